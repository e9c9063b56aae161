/*
 * A Regex that matches a whole string against a wildcard pattern.
 */
using System;
using System.Text.RegularExpressions;

namespace Sage.Eb.SwiftPNP2
{
    class Wildcard : Regex
	{
		public Wildcard(string pattern) : base(ToRegex(pattern))
		{ }

		public Wildcard(string pattern, RegexOptions options) : base(ToRegex(pattern), options)
		{ }

		public static string ToRegex(string pattern)
		{
            // "*.txt" becomes ^.*\.txt$; "?" matches any one character, and an escaped ".*" pair
            // collapses to ".*".
            return "^" + Regex.Escape(pattern).Replace(@"\.\*", ".*").Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
		}
	}
}
