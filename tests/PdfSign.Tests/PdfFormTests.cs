/*
 * Tests Filler.GeneratePdfFile and the parameter parser, using helpers that build and read PDFs.
 * MakeForm writes an A4 form whose text fields all hold "template", Text pulls its words back out
 * through PdfPig, and TempDir gives each test its own folder. The tests check filling and
 * flattening, single-character "Name#n" fields, clearing of fields with no value, and the rules
 * for parsing parameter strings.
 */
using System;
using System.IO;
using System.Linq;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Sage.Eb.Pdf.Form;
using Xunit;

namespace PdfSign.Tests
{
    public class PdfFormTests
    {
        /// <summary>
        /// Always writes dir/form.pdf, so a second call in the same folder overwrites it. Fields
        /// are stacked 30 points apart: the first spans y 750 to 770, the second 720 to 740.
        /// </summary>
        internal static string MakeForm(string dir, params string[] fields)
        {
            string path = Path.Combine(dir, "form.pdf");
            using (var fs = new FileStream(path, FileMode.Create))
            {
                var doc = new Document(PageSize.A4);
                var writer = PdfWriter.GetInstance(doc, fs);
                doc.Open();
                doc.Add(new Paragraph("Mandate form"));
                float y = 750;
                foreach (string name in fields)
                {
                    // "template" shows whether a field was cleared or replaced.
                    var tf = new TextField(writer, new Rectangle(100, y, 400, y + 20), name) { Text = "template" };
                    writer.AddAnnotation(tf.GetTextField());
                    y -= 30;
                }
                doc.Close();
            }
            return path;
        }

        internal static string Text(string pdf)
        {
            using (var d = UglyToad.PdfPig.PdfDocument.Open(pdf))
                return string.Join("\n", d.GetPages().Select(p => string.Join(" ", p.GetWords().Select(w => w.Text))));
        }

        internal static string TempDir()
        {
            // The "N" format gives 32 hex digits with no dashes, so each call creates a new
            // folder.
            string dir = Path.Combine(Path.GetTempPath(), "pdfsign-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void GeneratePdfFile_fills_the_form_and_flattens_it()
        {
            string dir = TempDir();
            string form = MakeForm(dir, "varRUM", "varDEBTORNAME");
            string output = Path.Combine(dir, "out.pdf");
            // The existing file checks that the output is overwritten.
            File.WriteAllText(output, "earlier output");

            Filler.GeneratePdfFile("varRUM = 'RUM-0001'; varDEBTORNAME = 'Jean Dupont';", "", form, output);

            string text = Text(output);
            Assert.Contains("RUM-0001", text);
            Assert.Contains("Jean Dupont", text);
            Assert.DoesNotContain("template", text);
            var reader = new PdfReader(output);
            // No AcroFields left means the form was flattened.
            Assert.Empty(reader.AcroFields.Fields);
        }

        [Fact]
        public void Position_fields_take_one_character_and_unmatched_fields_are_cleared()
        {
            string dir = TempDir();
            string form = MakeForm(dir, "Zip#2", "Zip#7", "Other", "Nope#0");
            string output = Path.Combine(dir, "out.pdf");

            // Zip#2 gets the character at zero-based index 2 of 12345, which is 3. Other and
            // Nope#0 have no parameter, and Zip#7 is past the end.
            Filler.GeneratePdfFile("Zip=12345", "", form, output);

            string[] words = Text(output).Split(new[] { ' ', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            Assert.Contains("3", words);
            Assert.DoesNotContain("template", words);
            Assert.DoesNotContain("12345", words);
        }

        [Fact]
        public void A_position_that_is_not_a_number_fails()
        {
            string dir = TempDir();
            string form = MakeForm(dir, "Zip#x");
            // The text after # must parse as a number.
            Assert.Throws<FormatException>(() => Filler.GeneratePdfFile("Zip=12345", "", form, Path.Combine(dir, "out.pdf")));
        }

        [Fact]
        public void Parameter_string_rules()
        {
            // Spaces around names and values are trimmed, quotes are stripped, empty segments are
            // skipped, a repeated name keeps all its values joined by commas, and b=c=d keeps only
            // c.
            var nvc = Helpers.EqualAndDashSeparatedNameValueStringToNameValueCollection(" a = 'x' ;;b=c=d;a=\"y\";");
            Assert.Equal(2, nvc.Count);
            Assert.Equal("x,y", nvc["a"]);
            Assert.Equal("c", nvc["b"]);
            // A segment with no '=' throws instead of being skipped.
            Assert.Throws<IndexOutOfRangeException>(() => Helpers.EqualAndDashSeparatedNameValueStringToNameValueCollection("a=1;noequal"));
        }
    }
}
