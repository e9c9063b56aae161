// Stands in for the Crystal Reports runtime (CrystalDecisions.*, Windows only) with the members
// 005's ImplMDTE.m_GeneratePdfFile calls: ReportDocument.Load, its ReportClientDocument's
// DataDefController (formula fields: Find, Item, Clone, Text, Modify) and ExportToDisk to PDF,
// handing the PDF writing on to the served package iTextSharp.LGPLv2.Core.
// A report here is a plain text template (MANDAT.RPT):
//   ; comment
//   @NAME=formula      declares the formula field NAME with its default formula text
//   @IMAGE NAME        places the picture whose file the formula NAME names, when there is one
//   any other line     is printed, each {NAME} replaced by the value of formula NAME
// A formula's text is evaluated as a Crystal string expression: 'quoted' or "quoted" strings
// (doubled quotes inside), chr(n), numbers, joined by & or +; text that is not such an
// expression prints as it is. A value's line breaks start new lines.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using CrystalDecisions.ReportAppServer.ClientDoc;
using CrystalDecisions.ReportAppServer.DataDefModel;
using CrystalDecisions.Shared;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class LoadSaveReportException : Exception
    {
        public LoadSaveReportException(string message, Exception inner) : base(message, inner) { }
    }

    public class ReportDocument : IDisposable
    {
        private readonly List<string> m_lines = new List<string>();

        public ISCDReportClientDocument ReportClientDocument { get; } = new ISCDReportClientDocument();

        public void Load(string filename)
        {
            string[] lines;
            try
            {
                lines = File.ReadAllLines(filename, Encoding.UTF8);
            }
            catch (Exception e)
            {
                throw new LoadSaveReportException("Load report failed: " + filename, e);
            }
            m_lines.Clear();
            FormulaFields formulas = ReportClientDocument.DataDefController.DataDefinition.FormulaFields;
            formulas.Clear();
            foreach (string line in lines)
            {
                if (line.StartsWith(";"))
                    continue;
                int eq = line.IndexOf('=');
                if (line.StartsWith("@") && !line.StartsWith("@IMAGE ") && eq > 1)
                    formulas.Add(new FormulaField { Name = line.Substring(1, eq - 1).Trim(), Text = line.Substring(eq + 1) });
                else
                    m_lines.Add(line);
            }
        }

        public void ExportToDisk(ExportFormatType formatType, string fileName)
        {
            // Crystal can also export to Word, Excel, rich text and its own report format; here
            // every format but PDF throws.
            if (formatType != ExportFormatType.PortableDocFormat)
                throw new NotSupportedException("Only PDF export is available: " + formatType);
            FormulaFields formulas = ReportClientDocument.DataDefController.DataDefinition.FormulaFields;
            var font = new Font(BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED), 10);
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            {
                var doc = new Document(PageSize.A4, 50, 50, 50, 50);
                PdfWriter.GetInstance(doc, fs);
                doc.Open();
                foreach (string line in m_lines)
                {
                    if (line.StartsWith("@IMAGE "))
                    {
                        int i = formulas.Find(line.Substring(7).Trim(), CrFieldDisplayNameTypeEnum.crFieldDisplayNameName, CeLocale.ceLocaleUserDefault);
                        string path = i < 0 ? "" : Evaluate(formulas[i].Text);
                        if (path.Length > 0 && File.Exists(path))
                            doc.Add(Image.GetInstance(path));
                        continue;
                    }
                    var text = new StringBuilder();
                    int pos = 0;
                    while (pos < line.Length)
                    {
                        int open = line.IndexOf('{', pos);
                        int close = open < 0 ? -1 : line.IndexOf('}', open);
                        if (close < 0)
                        {
                            text.Append(line, pos, line.Length - pos);
                            break;
                        }
                        text.Append(line, pos, open - pos);
                        int i = formulas.Find(line.Substring(open + 1, close - open - 1), CrFieldDisplayNameTypeEnum.crFieldDisplayNameName, CeLocale.ceLocaleUserDefault);
                        text.Append(i < 0 ? line.Substring(open, close - open + 1) : Evaluate(formulas[i].Text));
                        pos = close + 1;
                    }
                    foreach (string part in text.ToString().Replace("\r\n", "\n").Split('\r', '\n'))
                        doc.Add(new Paragraph(part.Length == 0 ? " " : part, font));
                }
                doc.Close();
            }
        }

        /// <summary>Value of a formula text: a string expression, or the text itself.</summary>
        internal static string Evaluate(string formula)
        {
            var sb = new StringBuilder();
            string s = formula ?? "";
            int i = 0;
            while (true)
            {
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                if (i >= s.Length) return sb.ToString();
                char c = s[i];
                if (c == '\'' || c == '"')
                {
                    int j = i + 1;
                    while (true)
                    {
                        if (j >= s.Length) return s;
                        if (s[j] == c)
                        {
                            if (j + 1 < s.Length && s[j + 1] == c) { sb.Append(c); j += 2; continue; }
                            break;
                        }
                        sb.Append(s[j++]);
                    }
                    i = j + 1;
                }
                else if (string.Compare(s, i, "chr(", 0, 4, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    int end = s.IndexOf(')', i);
                    if (end < 0 || !int.TryParse(s.Substring(i + 4, end - i - 4).Trim(), out int code)) return s;
                    sb.Append((char)code);
                    i = end + 1;
                }
                else
                {
                    int j = i;
                    while (j < s.Length && (char.IsDigit(s[j]) || s[j] == '.' || s[j] == '-')) j++;
                    if (j == i) return s;
                    // Numbers are copied as text and + joins like &, so 1 + 2 gives "12" here
                    // where Crystal adds them to 3. A field reference such as {table.x}, or any
                    // function other than chr, stops at the first character and returns the whole
                    // formula as written.
                    sb.Append(s, i, j - i);
                    i = j;
                }
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                if (i >= s.Length) return sb.ToString();
                if (s[i] != '&' && s[i] != '+') return s;
                i++;
            }
        }

        /// <summary>
        /// Dispose does nothing here, so the document stays usable afterwards, whereas Crystal's
        /// ReportDocument releases its report engine resources.
        /// </summary>
        public void Dispose()
        {
        }
    }
}

namespace CrystalDecisions.Shared
{
    public enum ExportFormatType
    {
        NoFormat = 0,
        CrystalReport = 1,
        RichText = 2,
        WordForWindows = 3,
        Excel = 4,
        PortableDocFormat = 5
    }
}

namespace CrystalDecisions.ReportAppServer.ClientDoc
{
    public class ISCDReportClientDocument
    {
        public Controllers.DataDefController DataDefController { get; } = new Controllers.DataDefController();
    }
}

namespace CrystalDecisions.ReportAppServer.Controllers
{
    public class DataDefController
    {
        public DataDefinition DataDefinition { get; } = new DataDefinition();

        public FormulaFieldController FormulaFieldController => new FormulaFieldController(DataDefinition.FormulaFields);
    }

    public class FormulaFieldController
    {
        private readonly FormulaFields m_fields;

        internal FormulaFieldController(FormulaFields fields)
        {
            m_fields = fields;
        }

        /// <summary>Replaces the formula field by its edited copy.</summary>
        public void Modify(ISCRField oldField, ISCRField newField)
        {
            m_fields.Replace((FormulaField)oldField, (FormulaField)newField);
        }
    }
}

namespace CrystalDecisions.ReportAppServer.DataDefModel
{
    public enum CrFieldDisplayNameTypeEnum
    {
        crFieldDisplayNameName = 0,
        crFieldDisplayNameFormula = 1,
        crFieldDisplayNameLong = 2,
        crFieldDisplayNameShort = 3
    }

    public enum CeLocale
    {
        ceLocaleUserDefault = 1024
    }

    public class DataDefinition
    {
        public FormulaFields FormulaFields { get; } = new FormulaFields();
    }

    public interface ISCRField
    {
        string Name { get; }
        object Clone(bool deepClone);
    }

    public class FormulaField : ISCRField
    {
        public string Name { get; set; }
        public string Text { get; set; }

        /// <summary>
        /// deepClone is ignored, and both forms give the same new copy of Name and Text, whereas
        /// Crystal copies nested objects only for a deep clone.
        /// </summary>
        public object Clone(bool deepClone)
        {
            return new FormulaField { Name = Name, Text = Text };
        }
    }

    public class FormulaFields
    {
        private readonly List<FormulaField> m_list = new List<FormulaField>();

        public int Count => m_list.Count;

        public FormulaField this[int index] => m_list[index];

        /// <summary>Index of the field of that name (case-insensitive), or -1.</summary>
        public int Find(string name, CrFieldDisplayNameTypeEnum displayNameType, CeLocale locale)
        {
            // displayNameType and locale are ignored, and the name is always matched as a plain
            // name, whereas Crystal compares it in the display form that displayNameType selects.
            return m_list.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal void Add(FormulaField field) => m_list.Add(field);

        internal void Clear() => m_list.Clear();

        internal void Replace(FormulaField oldField, FormulaField newField)
        {
            int i = m_list.IndexOf(oldField);
            if (i < 0)
                throw new ArgumentException("The formula field " + oldField.Name + " is not in the report.");
            m_list[i] = newField;
        }
    }
}
