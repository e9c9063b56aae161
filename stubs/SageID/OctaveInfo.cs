// Stand-in for OctaveInfo of the sign-in service library (Sage.Eb.SageID), which checks with the
// sign-in service that an identifier names a known identity. There is no sign-in service here:
// an identifier is taken as known when it has the form the service gives (1 to 8 letters or
// digits); otherwise the check fails and LastException says why.
using System.Text.RegularExpressions;

namespace Sage.Eb.SageID
{
    public class OctaveInfo
    {
        public string LastException { get; private set; }

        public bool ValidateOctaveInfo2(string id)
        {
            LastException = null;
            if (id == null || !Regex.IsMatch(id, "^[a-zA-Z0-9]{1,8}$"))
            {
                LastException = string.Format("identity '{0}' unknown to the sign-in service", id);
                return false;
            }
            return true;
        }
    }
}
