// Stand-in for the UMAPI user service, which signs callers in and grants them the API role levels
// (AdminApi 2101, SimpleApi 2102, ExtendedApi 2103) that [UmapiRole] asks for. There is no such
// service here: the users, their passwords, their granted levels and, optionally, their SFB logon
// code are read from its own small settings file, umapi-users.xml, next to the program.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Umapi.StandIn
{
    public static class UmapiUserService
    {
        class User
        {
            public string Password;
            public int[] Levels;
            public string Code;
        }

        static readonly Lazy<Dictionary<string, User>> users = new Lazy<Dictionary<string, User>>(Load);

        static Dictionary<string, User> Load()
        {
            string path = Path.Combine(Path.GetDirectoryName(typeof(UmapiUserService).Assembly.Location), "umapi-users.xml");
            var d = new Dictionary<string, User>(StringComparer.OrdinalIgnoreCase);
            if (!File.Exists(path))
                return d;
            foreach (var u in XDocument.Load(path).Root.Elements("user"))
            {
                d[(string)u.Attribute("name")] = new User
                {
                    Password = (string)u.Attribute("password") ?? "",
                    Levels = ((string)u.Attribute("levels") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToArray(),
                    Code = (string)u.Attribute("code")
                };
            }
            return d;
        }

        /// <summary>True when the user is known and the password is his.</summary>
        public static bool Authenticate(string user, string password)
        {
            return user != null && users.Value.TryGetValue(user, out User u) && u.Password == password;
        }

        /// <summary>True when the role level is granted to the user.</summary>
        public static bool HasRole(string user, int level)
        {
            return user != null && users.Value.TryGetValue(user, out User u) && u.Levels.Contains(level);
        }

        /// <summary>The user's SFB logon code, null when he has none.</summary>
        public static string GetCode(string user)
        {
            return user != null && users.Value.TryGetValue(user, out User u) ? u.Code : null;
        }
    }
}
