/*
 * Checks the paging XML that GetPagination builds from a COUNT(*) query. The static constructor
 * inserts three rows for one VPNAME through MySqlConnector. Each assertion then asks for a page
 * through the ADODB-style call and compares the whole XML string.
 */
using System;
using MySqlConnector;
using Xunit;

namespace Libraries.Tests
{
    /// <summary>COMMONPAY.TOOLS.GetPagination, the paging block of every list of 001/005/008, read
    /// through ADODB from rows inserted in the project's MariaDB (scripts/db.sh; settings in db/db.env).</summary>
    public class CommonPayPaginationTests
    {
        /// <summary>
        /// DB_PORT overrides the default port 3307; the seeding connection and Dsn both use it, so
        /// they reach the same database.
        /// </summary>
        static readonly string Port = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
        static readonly string Dsn = "Provider=SQLOLEDB;Data Source=127.0.0.1," + Port + ";Initial Catalog=backend;User ID=backend;Password=backend";

        /// <summary>
        /// Runs once, before the first test of the class, so the three rows exist when the count
        /// query runs.
        /// </summary>
        static CommonPayPaginationTests()
        {
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + Port + ";Database=backend;User ID=backend;Password=backend"))
            {
                cnx.Open();
                foreach (string devise in new[] { "EUR", "USD", "CHF" })
                    using (var cmd = new MySqlCommand("INSERT INTO COURS_DEVISE_WEB (VPNAME, DEVISE, COURS) VALUES (@v, @d, 1)", cnx))
                    {
                        cmd.Parameters.AddWithValue("@v", "PAGENT");
                        cmd.Parameters.AddWithValue("@d", devise);
                        cmd.ExecuteNonQuery();
                    }
            }
        }

        /// <summary>
        /// The count query filters on the same VPNAME the constructor inserted; cmd starts as null
        /// and is handed over by ref.
        /// </summary>
        static string Pagination(string currentPage, string pageSize = "2")
        {
            ADODB.Command cmd = null;
            return new COMMONPAY.TOOLS().GetPagination(currentPage, pageSize, "SELECT COUNT(*) AS NUMELMNT FROM COURS_DEVISE_WEB WHERE VPNAME = 'PAGENT'", ref cmd, Dsn);
        }

        [Fact]
        public void CountsTheRowsIntoPages()
        {
            // Worked: 3 rows with pagesize 2 give maxpages 2. An empty currentPage reads as page
            // 1, which gets a nextpage of 2 and no prepage.
            Assert.Equal("<pagination><pagesize>2</pagesize><numelmt>3</numelmt><maxpages>2</maxpages><currentpage>1</currentpage><nextpage>2</nextpage></pagination>", Pagination(""));
            // Page 2 is the last page, so prepage 1 appears and nextpage is left out.
            Assert.Equal("<pagination><pagesize>2</pagesize><numelmt>3</numelmt><maxpages>2</maxpages><currentpage>2</currentpage><prepage>1</prepage></pagination>", Pagination("2"));
            // no page size: the lists' default of 20 rows
            Assert.Equal("<pagination><pagesize></pagesize><numelmt>3</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination>", Pagination("", ""));
        }
    }
}
