/*
 * Tests UserEntity.Check against rows written once by the static constructor: a login mapped to a
 * user code, that user's entity, mail and language, an active profile, and one function granted to
 * that profile. Check reads the login from the UserName action argument and the database from
 * ConnectionString. It then either fills in the user's mail and language or throws
 * ForbiddenException.
 */
using System.Web.Http.Controllers;
using MySqlConnector;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>The rights check every data route starts with (UserEntity.Check over MyOpen), against
    /// rows inserted in the project's MariaDB (scripts/db.sh; settings in db/db.env).</summary>
    public class UserEntityCheckTests
    {
        const string Dsn = "Provider=SQLOLEDB;Data Source=127.0.0.1,3307;Initial Catalog=backend;User ID=backend;Password=backend";

        static UserEntityCheckTests()
        {
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + (System.Environment.GetEnvironmentVariable("DB_PORT") ?? "3307") + ";Database=backend;User ID=backend;Password=backend"))
            {
                cnx.Open();
                // The rows form a chain: the login to user JDOE (IUT), JDOE to entity ENT1 with a
                // mail and LCID 1036 (UTILS), JDOE to active profile 7 (PRU), and profile 7 to
                // LIST under SUPEA (PRF_FN), which is the grant SUPEA@LIST.
                Insert(cnx, "INSERT INTO IUT (ID_UTIL, VUNAME) VALUES (@a, @b)", "jdoe@bank", "JDOE");
                Insert(cnx, "INSERT INTO UTILS (VUNAME, VPNAME, EMAIL_UTIL, LCID) VALUES (@a, @b, @c, @d)", "JDOE", "ENT1", "jdoe@example.org ", 1036);
                Insert(cnx, "INSERT INTO PRU (VUNAME, IDPRF, ACTIF) VALUES (@a, @b, @c)", "JDOE", 7, 1);
                Insert(cnx, "INSERT INTO PRF_FN (IDPRF, VXNAME, FNNAME) VALUES (@a, @b, @c)", 7, "SUPEA", "LIST");
            }
        }

        static void Insert(MySqlConnection cnx, string sql, params object[] values)
        {
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                // Parameters are named @a, @b, @c and so on by position, matching the names in
                // each INSERT.
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + (char)('a' + i), values[i]);
                cmd.ExecuteNonQuery();
            }
        }

        static HttpActionContext Context(string logon)
        {
            var ctx = new HttpActionContext();
            ctx.ActionArguments["UserName"] = logon;
            ctx.ActionArguments["ConnectionString"] = Dsn;
            return ctx;
        }

        [Fact]
        public void GrantedUserPassesWithHisMailAndLanguage()
        {
            var user = new UserEntity();
            // The stored mail ends with a space and the expected value does not, so Check must
            // trim it.
            user.Check(Context("jdoe@bank"), "ENT1", "JDOE", "SUPEA@LIST");
            Assert.Equal("jdoe@example.org", user.m_emailToNotify);
            Assert.Equal(1036, user.m_language);
        }

        [Fact]
        public void UnknownUserOrFunctionIsForbidden()
        {
            // Both a login with no IUT row and a known user asking for DELETE, which profile 7
            // does not grant, must throw ForbiddenException.
            Assert.Throws<ForbiddenException>(() => new UserEntity().Check(Context("nobody@bank"), "ENT1", "NOBODY", "SUPEA@LIST"));
            Assert.Throws<ForbiddenException>(() => new UserEntity().Check(Context("jdoe@bank"), "ENT1", "JDOE", "SUPEA@DELETE"));
        }
    }
}
