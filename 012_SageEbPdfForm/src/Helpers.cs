/*
 * Turns a string such as "a=1;b='2'" into a NameValueCollection. The string is split on ';',
 * skipping empty entries, and each pair is split on '='. Names and values are trimmed, and
 * surrounding quote characters are removed from values.
 */
using System.Collections.Specialized;

namespace Sage.Eb.Pdf.Form
{
    public static class Helpers
    {
        static char[] dash = { ';' };
        static char[] equal = { '=' };
        static char[] quotationMark = { '\'', '"' };

        public static NameValueCollection EqualAndDashSeparatedNameValueStringToNameValueCollection(string nvcEqualAndDashSeparated)
        {
            NameValueCollection nvc = new NameValueCollection();

            string[] aPairs = nvcEqualAndDashSeparated.Split(dash, System.StringSplitOptions.RemoveEmptyEntries);
            foreach (string pair in aPairs)
            {
                // Only the first two pieces are used, so "a=b=c" gives name "a" and value "b".
                string[] aNameValue = pair.Split(equal);

                string strName = aNameValue[0];
                string strValue = aNameValue[1];

                try
                {
                    // For example, " 'x' " becomes "x".
                    strValue = strValue.Trim().Trim(quotationMark);
                }
                catch { }

                try
                {
                    // Adding a name twice keeps both values, and the indexer then returns them
                    // joined with commas.
                    nvc.Add(strName.Trim(), strValue.Trim());
                }
                catch { }

            }
            return nvc;
        }

    }
}
