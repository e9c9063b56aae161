/*
 * Checks how DbFilterClause turns a list of field/operator/value conditions into a SQL fragment,
 * using the filter classes that map request field names to columns. C builds one condition and Sql
 * passes a list of them with a filter. The tests cover quoting and operators, IN lists, enum and
 * keyword values, named date periods, literal timestamps, Julian day columns and the inputs that
 * must throw. The paging test reads a fixed five-row query through Paging over an OLE DB
 * connection taken from the calnezo alias.
 */
extern alias calnezo;
using System;
using System.Collections.Generic;
using Xunit;
using OleDb = calnezo::System.Data.OleDb;

namespace CalneZo.Tests
{
    /// <summary>How DbFilterClause writes a request's filter list as SQL, through the filters the routes use.</summary>
    public class FilterEngineTests
    {
        static FilterCondition C(string field, string op, params string[] values)
        {
            return new FilterCondition { field = field, op = op, values = values };
        }

        /// <summary>
        /// The filter supplies the column for each field name and whether the fragment opens with
        /// WHERE or with AND.
        /// </summary>
        static string Sql(IRapiFilter filter, params FilterCondition[] conditions)
        {
            return DbFilterClause.ToString(new List<FilterCondition>(conditions), filter);
        }

        [Fact]
        public void OperatorsBecomeSqlWithLiteralValues()
        {
            // A null list and an empty list both give an empty string, even when WHERE was asked
            // for.
            Assert.Equal("", DbFilterClause.ToString(null, new EVENT_Filter()));
            Assert.Equal("", Sql(new EVENT_Filter { withWhere = true }));

            // Single quotes in values are doubled. contains wraps the value in %…%, startswith
            // appends % and endswith prepends it. With withWhere, only the first condition opens
            // with WHERE and the rest are joined by AND.
            Assert.Equal(" WHERE NOMDOM = 'O''K' AND NOMMODULE <> 'X' AND NOMUTILISATEUR LIKE '%b''o%' AND LIBELLE1 LIKE 'File%' AND NOMDOM LIKE '%OM' ",
                Sql(new EVENT_Filter { withWhere = true }, C("domain", "eq", "O'K"), C("module", "neq", "X"), C("user", "contains", "b'o"),
                    C("detail", "startswith", "File"), C("domain", "endswith", "OM")));
            // Appended to an existing WHERE: every condition begins with AND.
            Assert.Equal(" AND AUDITID >= 5 AND AUDITID < 9 AND NOMDOM IS NULL AND NOMMODULE IS NOT NULL ",
                Sql(new EVENT_Filter(), C("id", "gte", "5"), C("id", "lt", "9"), C("domain", "isnull"), C("module", "isnotnull")));
            // Several values: IN / NOT IN; enum names are stored as their numbers.
            Assert.Equal(" AND TR.NOMDOM IN ('A','B''C') AND TR.TYPE NOT IN (0,2) AND TR.TYPENTF = 2 ",
                Sql(new HST_NTF_Filter(), C("domain", "eq", "A", "B'C"), C("type", "neq", "Info", "Error"), C("protocolname", "eq", "Smtp")));
            // "null" under eq/neq compares with SQL NULL.
            Assert.Equal(" AND F.VXNAMEFIC IS NULL AND F.VCNAMEFIC IS NOT NULL ",
                Sql(new TRF_FIC_Filter(), C("servicecode", "eq", "null"), C("clientcode", "neq", "null")));
            // Values are mapped per filter before they are written: version 3.0 is stored as H005,
            // and true as 1.
            Assert.Equal(" AND D.PROTOV = 'H005' AND E.VALIDITE_CONTRAT = 1 ",
                Sql(new EbicsBankList_Filter(), C("version", "eq", "3.0"), C("suspended", "eq", "true")));

            // An unknown operator, an unknown field and an unknown enum name each throw rather
            // than being passed on.
            Assert.Throws<Exception>(() => Sql(new EVENT_Filter(), C("domain", "like", "x")));
            Assert.Throws<Exception>(() => Sql(new EVENT_Filter(), C("nosuchfield", "eq", "x")));
            Assert.Throws<Exception>(() => Sql(new EVENT_Filter(), C("type", "eq", "Sometimes")));
            // A comparison that is written without quotes takes numbers only.
            Assert.Throws<Exception>(() => Sql(new EVENT_Filter(), C("id", "gt", "1 OR 1=1")));
        }

        [Fact]
        public void DatesTakeNamedPeriodsUnderEqAndLiteralsOtherwise()
        {
            DateTime today = DateTime.Today;
            // Expected timestamps use the ODBC escape form {ts 'yyyy-MM-dd HH:mm:ss'}.
            string Ts(DateTime d) => "{ts '" + d.ToString("yyyy-MM-dd HH:mm:ss") + "'}";

            // A named period covers whole days: today runs from midnight to 23:59:59, one second
            // before the next midnight.
            Assert.Equal(" AND DATETIME_EVT BETWEEN " + Ts(today) + " AND " + Ts(today.AddDays(1).AddSeconds(-1)) + " ",
                Sql(new EVENT_Filter(), C("date", "eq", "today")));
            Assert.Equal(" AND DATETIME_EVT BETWEEN " + Ts(today.AddDays(-1)) + " AND " + Ts(today.AddSeconds(-1)) + " ",
                Sql(new EVENT_Filter(), C("date", "eq", "yesterday")));
            // Counts back to the week's Monday. DayOfWeek gives Sunday 0, so for a Sunday
            // (7+0-1)%7 = 6 days back, and for a Wednesday (7+3-1)%7 = 2.
            DateTime monday = today.AddDays(-((7 + (int)today.DayOfWeek - 1) % 7));
            Assert.Equal(DayOfWeek.Monday, monday.DayOfWeek);
            Assert.Equal(" AND DATETIME_EVT BETWEEN " + Ts(monday) + " AND " + Ts(today.AddDays(1).AddSeconds(-1)) + " ",
                Sql(new EVENT_Filter(), C("date", "eq", "thisweek")));
            Assert.Equal(" AND DATETIME_EVT BETWEEN " + Ts(new DateTime(today.Year, 1, 1)) + " AND " + Ts(today.AddDays(1).AddSeconds(-1)) + " ",
                Sql(new EVENT_Filter(), C("date", "eq", "thisyear")));
            Assert.Throws<Exception>(() => Sql(new EVENT_Filter(), C("date", "eq", "someday")));

            // Outside eq, dates are literals: a date alone becomes midnight, and a full date and
            // time is kept to the second.
            Assert.Equal(" AND TR.DATENTF > {ts '2024-01-31 00:00:00'} AND TR.DATENTF <= {ts '2024-02-01 12:30:00'} ",
                Sql(new HST_NTF_Filter(), C("date", "gt", "2024-01-31"), C("date", "lte", "2024-02-01 12:30:00")));
            Assert.Equal(" AND CAST(T1.INITDATE AS DATE) = CAST({ts '2024-01-31 00:00:00'} AS DATE) ",
                Sql(new EbicsTIdentityList_Filter(), C("initialized", "eqdate", "2024-01-31")));
            // Only the ISO year-month-day form is accepted.
            Assert.Throws<Exception>(() => Sql(new HST_NTF_Filter(), C("date", "gt", "31/01/2024")));
            // Julian day columns: a named period compares the stored day from its start onward.
            Assert.Equal(" AND S_TFI.DATEEXEC_TFI >= " + today.ToJulianDate() + " ",
                Sql(new S_TFI_Filter(), C("vexecutiondate", "eq", "today")));
        }

        // Paging reads one page of a result and counts all its rows.
        [Fact]
        public void PagingReadsOnePageAndCountsEveryRow()
        {
            // from is 1-based: from 1 gives rows 1 and 2, and from 3 gives rows 3 and 4, with two
            // rows per page.
            foreach (var (from, page) in new[] { (1, new[] { 1, 2 }), (3, new[] { 3, 4 }) })
            {
                using (var cn = new OleDb.OleDbConnection("Provider=SQLOLEDB;Data Source=127.0.0.1," + (Environment.GetEnvironmentVariable("DB_PORT") ?? "3307") + ";Initial Catalog=backend;User ID=backend;Password=backend").MyOpen())
                {
                    var reader = new OleDb.OleDbCommand("SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5", cn).ExecuteReader();
                    var paging = new Paging { from = from, limit = 2 };
                    var rows = new List<int>();
                    // dbRecord moves the reader on and answers false once the page is read, so the
                    // loop stops after the page's rows.
                    while (paging.dbRecord(ref reader))
                        rows.Add(Convert.ToInt32(reader[0]));
                    Assert.Equal(page, rows);
                    // The count covers all five rows of the result, not just the two read.
                    Assert.Equal(5, paging.dbGetRecordCount());
                }
            }
        }
    }
}
