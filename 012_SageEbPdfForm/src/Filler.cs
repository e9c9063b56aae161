/*
 * Fills the fields of a PDF form template from a semicolon-separated name=value string and saves a
 * flattened copy with Aspose.Pdf. GeneratePdfFile creates a Filler and passes the string to the
 * string overload of Fill. That overload has Helpers parse the string into a NameValueCollection,
 * then hands it to the collection overload, which visits every form field. A field whose partial
 * name contains '#' gets one character of the matching value, chosen by the index after the '#'.
 * Other fields get the whole value, and fields with no matching name are set to empty.
 */
using System;
using System.IO;
using System.Collections.Specialized;

namespace Sage.Eb.Pdf.Form
{
    public class Filler
    {
        private void Fill(string pdfForm, string pdfOut, string nvcEqualAndDashSeparated)
        {
            Fill(pdfForm, pdfOut, Helpers.EqualAndDashSeparatedNameValueStringToNameValueCollection(nvcEqualAndDashSeparated));
        }

        private void Fill(string pdfForm, string pdfOut, NameValueCollection nvc)
        {
            try
            {
                // The old output file is removed before the template is opened, so a failure later
                // in the method leaves no stale output behind.
                File.Delete(pdfOut);

                Aspose.Pdf.License lic = new Aspose.Pdf.License();
                lic.SetLicense("Sage.Eb.Pdf.Form.Aspose.Pdf.lic");
                lic.Embedded = true;
                using (Aspose.Pdf.Document pdfDoc = new Aspose.Pdf.Document(pdfForm))
                {
                    string[] keys = nvc.AllKeys;

                    foreach (Aspose.Pdf.InteractiveFeatures.Forms.Field field in pdfDoc.Form.Fields)
                    {
                        if (field.PartialName.Contains("#"))
                        {
                            string[] arrNameAndPos = field.PartialName.Split('#');
                            // The text before '#' must equal a key exactly, because CompareTo must
                            // return zero.
                            string key = Array.Find(keys, element => element.CompareTo(arrNameAndPos[0]) == 0);
                            if (key != null)
                            {
                                // For example, with Ref=ABC, field "Ref#2" gets "C", while "Ref#5"
                                // gets an empty value because 5 is not less than the length 3.
                                Int32 pos = Int32.Parse(arrNameAndPos[1]);
                                if (pos < nvc[key].Length)
                                    field.Value = nvc[key].ToString()[pos].ToString();
                                else
                                    field.Value = "";

                            }
                            else
                                field.Value = "";


                        }
                        else
                        {
                            string key = Array.Find(keys, element => element.CompareTo(field.PartialName) == 0);
                            if (key != null)
                                field.Value = nvc[key];
                            else
                                field.Value = "";
                        }
                        // Marking each field read-only and then flattening turns the values into
                        // fixed page content in the saved file.
                        field.ReadOnly = true;
                    }

                    pdfDoc.Form.Flatten();

                    pdfDoc.Save(pdfOut);
                }
            }
            catch (Exception err)
            {
                throw err;
            }
        }

        /// <summary>
        /// Exceptions from parsing, licensing or saving are rethrown to the caller.
        /// </summary>
        public static void GeneratePdfFile(string nameValueParametersString,string culture, string formPdfTemplateFile, string outputPdfFile)
        {
            try
            {
                Filler f = new Filler();
                f.Fill(formPdfTemplateFile, outputPdfFile, nameValueParametersString);
            }
            catch (Exception err)
            {
                throw err;
            }
        }


    }
}
