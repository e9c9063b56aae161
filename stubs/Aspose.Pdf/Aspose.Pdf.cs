// Stands in for Aspose.Pdf, the paid PDF library that Sage.Eb.Pdf.Form.Filler (012) calls to fill
// and flatten an AcroForm. Only the members Filler.cs calls are here; the PDF work is handed on to
// the served package iTextSharp.LGPLv2.Core (PdfReader, AcroFields, PdfStamper).
// Licensing: no licence is ever accepted here. SetLicense leaves the document in the library's
// evaluation mode, as the library is without a licence: every saved page carries an
// "Evaluation Only." line at its top.
using System;
using System.Collections.Generic;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Aspose.Pdf.InteractiveFeatures.Forms;

namespace Aspose.Pdf
{
    public class License
    {
        internal static bool Licensed => false;

        public bool Embedded { get; set; }

        /// <summary>Looks for the licence by name; none is ever accepted, so evaluation mode stays.</summary>
        public void SetLicense(string licenseName)
        {
        }
    }

    public class Document : IDisposable
    {
        private readonly PdfReader m_reader;

        public Document(string filename)
        {
            m_reader = new PdfReader(File.ReadAllBytes(filename));
            Form = new Form(m_reader);
        }

        public Form Form { get; }

        public void Save(string outputFileName)
        {
            using (var fs = new FileStream(outputFileName, FileMode.Create, FileAccess.Write))
            {
                var stamper = new PdfStamper(m_reader, fs);
                AcroFields fields = stamper.AcroFields;
                foreach (Field f in Form.Fields)
                {
                    if (f.Changed)
                        fields.SetField(f.FullName, f.Value ?? "");
                    if (f.ReadOnly)
                        fields.SetFieldProperty(f.FullName, "setfflags", PdfFormField.FF_READ_ONLY, null);
                }
                stamper.FormFlattening = Form.Flattened;
                if (!License.Licensed)
                {
                    var font = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED);
                    for (int i = 1; i <= m_reader.NumberOfPages; i++)
                    {
                        Rectangle page = m_reader.GetPageSize(i);
                        ColumnText.ShowTextAligned(stamper.GetOverContent(i), Element.ALIGN_CENTER,
                            new Phrase("Evaluation Only.", new Font(font, 8)), (page.Left + page.Right) / 2, page.Top - 10, 0);
                    }
                }
                stamper.Close();
            }
        }

        public void Dispose()
        {
            m_reader.Close();
        }
    }

    public class Form
    {
        internal Form(PdfReader reader)
        {
            var list = new List<Field>();
            foreach (string name in reader.AcroFields.Fields.Keys)
                list.Add(new Field(name, reader.AcroFields.GetField(name)));
            Fields = list.ToArray();
        }

        public Field[] Fields { get; }

        internal bool Flattened { get; private set; }

        /// <summary>Turns every field into plain page content when the document is saved.</summary>
        public void Flatten()
        {
            Flattened = true;
        }
    }
}

namespace Aspose.Pdf.InteractiveFeatures.Forms
{
    public class Field
    {
        private string m_value;

        internal Field(string fullName, string value)
        {
            FullName = fullName;
            m_value = value;
        }

        internal string FullName { get; }
        internal bool Changed { get; private set; }

        /// <summary>The field's own name, without the names of the fields above it.</summary>
        public string PartialName
        {
            get
            {
                int dot = FullName.LastIndexOf('.');
                return dot < 0 ? FullName : FullName.Substring(dot + 1);
            }
        }

        public string Value
        {
            get { return m_value; }
            set { m_value = value; Changed = true; }
        }

        public bool ReadOnly { get; set; }
    }
}
