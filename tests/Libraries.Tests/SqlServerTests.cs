/*
 * Builds SQL Server trigger and procedure scripts with the SqlServer generator from mapping rows
 * stored in UP_SYNC_MAPPING and read back as an ADODB Recordset. Each script is written through a
 * StreamWriter into a temp file and then parsed with ScriptDom's TSql160Parser to prove it is
 * T-SQL. Mapping replaces a source table's rows, so each test starts from exactly the rows it
 * passes. The assertions match exact fragments: object names, the filter taken from WINSERTED,
 * ELMRULES translations, declarations, key handling in UPDATE and DELETE, and table order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.XPath;
using ADODB;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Sage.Eb.Sync.Data;
using Xunit;

namespace Libraries.Tests
{
    /// <summary>
    /// 003: scripts written from mapping rows read out of the database (test.sh starts it), and
    /// checked to be T-SQL by the ScriptDom parser (SQL Server itself does not run here).
    /// </summary>
    public class SqlServerTests : IDisposable
    {
        private const string Dsn = "Provider=SQLOLEDB;Data Source=127.0.0.1,3307;Initial Catalog=backend;User ID=backend;Password=backend";
        private const string Formula = "C.CTC_ID int,C.CTC_NOM varchar(30);SELECT C.CTC_ID, C.CTC_NOM FROM SBE.CONTACT C WHERE C.CTC_CLIENT = @CLIENT_CODE";
        /// <summary>
        /// One connection per test instance: the constructor opens it and Dispose closes it; the
        /// generator also lives per instance.
        /// </summary>
        private readonly Connection _cn = new Connection();
        private readonly SqlServer _gen = new SqlServer();

        public SqlServerTests() { _cn.Open(Dsn); }
        public void Dispose() { _cn.Close(); }

        // NAME, ELM_INSERTED, ELM_INSERTED_NAT, ELM_INSERTED_LNG, ELM_TO_INSERT, ELM_TO_INSERT_LNG, PK, CANINSERT, ELMRULES, FORMULITE, WINSERTED
        private static readonly object[][] Client =
        {
            new object[] { "TIERS", "CODE", "varchar", 20, "TIE_CODE", 20, "1", "1", "NO", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "NOM", "varchar", 60, "TIE_NOM", 35, "0", "1", "TRUNC", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", null, null, null, "TIE_TYPE", 1, "0", "1", "VALUESTR(O'K)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", null, null, null, "TIE_SOC", null, "1", "1", "VALUENUM(1)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "SIRET", "varchar", 14, "TIE_SIREN", 9, "0", "1", "SPLIT(1,9)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "DEVISE", "char(3)", 3, "TIE_DEV", 3, "0", "1", "RESTRICT", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "PAYS", "varchar", 3, "TIE_PAYS", 2, "0", "1", "SELECT P.ISO2 FROM SBE.PAYS P WHERE P.ISO3 = @CLIENT_PAYS", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "ETAT", "char(1)", 1, "TIE_ACTIF", null, "0", "1", "CASE WHEN @CLIENT_ETAT = 'A' THEN 1 ELSE 0 END", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "CREATION", "datetime", null, "TIE_DATCRE", null, "0", "1", "NO", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS", "INTERNE", "varchar", 5, "TIE_INTERNE", 5, "0", "0", "NO", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", "CODE", "varchar", 20, "ADR_TIERS", 20, "1", "1", "NO", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", null, null, null, "ADR_NUM", null, "1", "1", "VALUENUM(1)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", "VILLE", "varchar", 40, "ADR_LIGNE", 120, "0", "1", "CONCAT(@CLIENT_RUE, ' ', @CLIENT_VILLE)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", "RUE", "varchar", 80, "ADR_LIGNE", 120, "0", "1", "CONCAT(@CLIENT_RUE, ' ', @CLIENT_VILLE)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", "CP", "varchar", 10, "ADR_CP", 5, "0", "1", "LEFT(@CLIENT_CP, 5)", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_ADR", null, null, null, "ADR_ORIGINE", 10, "0", "1", "@UP_VAR_TRIGGER_TYPE", null, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_CTC", "CODE", "varchar", 20, "CTC_TIERS", 20, "1", "1", "NO", Formula, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_CTC", null, null, null, "CTC_NUM", null, "1", "1", "@C_CTC_ID", Formula, "CLIENT.ETAT <> 'S'" },
            new object[] { "TIERS_CTC", null, null, null, "CTC_NOM", 30, "0", "1", "@C_CTC_NOM", Formula, "CLIENT.ETAT <> 'S'" },
        };

        /// <summary>
        /// Each name matches the value at the same index in every Client row; Mapping binds them by
        /// position, so a new column needs a value in each row at that index.
        /// </summary>
        private static readonly string[] Columns = { "NAME", "ELM_INSERTED", "ELM_INSERTED_NAT", "ELM_INSERTED_LNG", "ELM_TO_INSERT", "ELM_TO_INSERT_LNG",
            "ELM_TO_INSERT_PK", "ELM_TO_INSERT_CANINSERT", "ELMRULES", "FORMULITE", "WINSERTED" };

        /// <summary>
        /// Deletes the source's earlier rows, inserts one row per array entry with ORDRE set to its
        /// index, then selects ordered by NAME and ORDRE. That keeps each target table's rows
        /// together in the Recordset (TIERS, TIERS_ADR, TIERS_CTC) whatever order the array uses.
        /// </summary>
        private Recordset Mapping(string source, object[][] rows)
        {
            // Type.Missing as the parameters argument makes Execute use the parameters appended to
            // the command.
            object n, none = Type.Missing;
            var del = new Command { ActiveConnection = _cn, CommandText = "DELETE FROM UP_SYNC_MAPPING WHERE TABSOURCE = ?" };
            del.Parameters.Append(del.CreateParameter("S", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 64, source));
            // 128 is ADO's adExecuteNoRecords, since DELETE and INSERT return no rows.
            del.Execute(out n, ref none, 128);
            for (int i = 0; i < rows.Length; i++)
            {
                var ins = new Command { ActiveConnection = _cn, CommandText = "INSERT INTO UP_SYNC_MAPPING (TABSOURCE, ORDRE, " + string.Join(", ", Columns) + ") VALUES (?, ?" + string.Concat(Enumerable.Repeat(", ?", Columns.Length)) + ")" };
                foreach (object v in new object[] { source, i }.Concat(rows[i]))
                    ins.Parameters.Append(ins.CreateParameter("", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 1000, v));
                ins.Execute(out n, ref none, 128);
            }
            var sel = new Command { ActiveConnection = _cn, CommandText = "SELECT " + string.Join(", ", Columns) + " FROM UP_SYNC_MAPPING WHERE TABSOURCE = ? ORDER BY NAME, ORDRE" };
            sel.Parameters.Append(sel.CreateParameter("S", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 64, source));
            // The returned Recordset starts on its first row; each generator call reads through
            // it, which is why callers rewind with MoveFirst between scripts.
            return sel.Execute(out n, ref none);
        }

        /// <summary>
        /// A named delegate lets the lambda's StreamWriter parameter be passed on by ref to the
        /// generator methods.
        /// </summary>
        private delegate void Writer(StreamWriter sw);

        /// <summary>
        /// Disposing the writer before reading flushes the whole script to disk; the finally block
        /// deletes the temp file even when the generator throws.
        /// </summary>
        private static string Script(Writer write)
        {
            string path = Path.GetTempFileName();
            try
            {
                using (var sw = new StreamWriter(path, false, new UTF8Encoding(false)))
                    write(sw);
                return File.ReadAllText(path);
            }
            finally { File.Delete(path); }
        }

        /// <summary>
        /// The parser runs with quoted identifiers on; on failure, the message lists each error's
        /// line and text followed by the full script.
        /// </summary>
        private static void AssertTSql(string sql)
        {
            IList<ParseError> errors;
            new TSql160Parser(true).Parse(new StringReader(sql), out errors);
            Assert.True(errors.Count == 0, string.Join("\n", errors.Select(e => "line " + e.Line + ": " + e.Message)) + "\n" + sql);
        }

        private string Trigger(string type, Recordset rs)
        {
            return Script(sw =>
            {
                _gen.TriggerHeader("CLIENT", type, ref sw, "0x01", "0x02", "CLI");
                if (type == "INSERT") _gen.TriggerBodyInsert("CLIENT", ref rs, ref sw, "SBE");
                else if (type == "UPDATE") _gen.TriggerBodyUpdate("CLIENT", ref rs, ref sw, "SBE");
                else _gen.TriggerBodyDelete("CLIENT", ref rs, ref sw, "SBE");
                _gen.TriggerFooter(ref sw);
            });
        }

        // L01: the three triggers of a source table from its mapping rows, valid T-SQL
        [Fact]
        public void L01_Triggers_from_mapping_rows_are_valid_TSql()
        {
            Recordset rs = Mapping("CLIENT", Client);
            string insert = Trigger("INSERT", rs);
            // The INSERT trigger read the Recordset to its end, so it is rewound before the next
            // trigger reuses it.
            rs.MoveFirst();
            string update = Trigger("UPDATE", rs);
            rs.MoveFirst();
            string delete = Trigger("DELETE", rs);

            foreach (string sql in new[] { insert, update, delete })
                AssertTSql(sql);
            Assert.Contains("CREATE TRIGGER UP_CLI_INSERT ON CLIENT AFTER INSERT", insert);
            Assert.Contains("IF @cntInfo = 0x02", insert);
            // The WINSERTED condition on CLIENT is rewritten onto the inserted table under the
            // alias New.
            Assert.Contains("FROM inserted New WHERE New.ETAT <> 'S'", insert);
            // Columns come out in reverse mapping order; the non-key values come from the
            // formula's variables, and the key comes from @CLIENT_CODE.
            Assert.Contains("INSERT INTO SBE.TIERS_CTC(CTC_NOM,CTC_NUM,CTC_TIERS) VALUES (@C_CTC_NOM,@C_CTC_ID,@CLIENT_CODE)", insert);
            Assert.Contains("CREATE TRIGGER UP_CLI_UPDATE ON CLIENT AFTER UPDATE", update);
            Assert.Contains("FROM deleted Old", delete);
        }

        // L01 from XML: the body is the node's SQL with the schema and holding put in
        [Fact]
        public void L01_Trigger_body_from_xml()
        {
            // Both $UNI_SCHEMA$ and $SYS_SCHEMA$ become the schema argument SBE, and $UNI_HOLDING$
            // becomes HLD01, as the assertions below check.
            var doc = new XPathDocument(new StringReader("<sync><CLIENT><insert>INSERT INTO $UNI_SCHEMA$.TIERS (TIE_CODE, TIE_HLD) SELECT CODE, '$UNI_HOLDING$' FROM inserted</insert>"
                + "<delete>DELETE FROM $SYS_SCHEMA$.TIERS WHERE TIE_CODE IN (SELECT CODE FROM deleted)</delete></CLIENT></sync>"));
            XPathNavigator nav = doc.CreateNavigator();
            string sql = Script(sw =>
            {
                _gen.TriggerHeader("CLIENT", "INSERT", ref sw, "0x01", "0x02", "CLI");
                // The XML overloads take an XPath and a navigator in place of a Recordset and copy
                // that node's SQL into the body.
                _gen.TriggerBodyInsert("/sync/CLIENT/insert", ref nav, ref sw, "SBE", "HLD01");
                _gen.TriggerBodyDelete("/sync/CLIENT/delete", ref nav, ref sw, "SBE", "HLD01");
                _gen.TriggerFooter(ref sw);
            });
            AssertTSql(sql);
            Assert.Contains("INSERT INTO SBE.TIERS (TIE_CODE, TIE_HLD) SELECT CODE, 'HLD01' FROM inserted", sql);
            Assert.Contains("DELETE FROM SBE.TIERS WHERE", sql);
        }

        // L02: the migration procedure copies the whole source table, logging each failed INSERT
        [Fact]
        public void L02_Migration_procedure_is_valid_TSql()
        {
            Recordset rs = Mapping("CLIENT", Client);
            string sql = Script(sw =>
            {
                _gen.ProcHeader("CLIENT", "MIGR", ref sw, "0x01", "CLI");
                _gen.ProcBodyMigr("CLIENT", ref rs, ref sw, "SBE", "LOG");
                _gen.ProcFooter(ref sw, "CLI", "SBEUSER");
            });
            AssertTSql(sql);
            Assert.Contains("CREATE PROCEDURE UP_CLI_MIGR", sql);
            Assert.Contains("FROM CLIENT New WHERE New.ETAT <> 'S'", sql);
            // Counting by Split: the number of pieces minus one gives three inserts into
            // LOG.UP_MIGR_LOG, matching the three target tables; "LOG" is the schema argument.
            Assert.Equal(3, sql.Split(new[] { "INSERT INTO LOG.UP_MIGR_LOG" }, StringSplitOptions.None).Length - 1);
            // the RESTRICT check runs inside its row's TRY (the procedure's own TRY is the first)
            Assert.Equal(2, sql.Substring(0, sql.IndexOf("IF LEN(@CLIENT_DEVISE) > 3")).Split(new[] { "BEGIN TRY" }, StringSplitOptions.None).Length - 1);
            // The footer grants execute on the procedure to the user passed as its last argument.
            Assert.Contains("GRANT EXECUTE ON OBJECT::dbo.UP_CLI_MIGR TO SBEUSER", sql);
        }

        // L03: the upgrade procedure
        [Fact]
        public void L03_Upgrade_procedure_is_valid_TSql()
        {
            Recordset rs = Mapping("CLIENT", Client);
            string sql = Script(sw =>
            {
                _gen.ProcHeaderUpgrade("CLIENT", "UPGRADE", ref sw, "0x01", "CLI");
                _gen.ProcBodyUpgrade("CLIENT", ref rs, ref sw, "SBE", "LOG");
                _gen.ProcFooterUpgrade(ref sw, "CLI", "SBEUSER");
            });
            AssertTSql(sql);
            Assert.Contains("CREATE PROCEDURE UP_CLI_UPGRADE", sql);
            // The upgrade footer also emits a call to the procedure it has just created.
            Assert.Contains("EXECUTE UP_CLI_UPGRADE", sql);
            Assert.Contains("INSERT INTO SBE.TIERS_ADR(", sql);
        }

        [Fact]
        public void ELMRULES_translate_to_insert_values()
        {
            string sql = Trigger("INSERT", Mapping("CLIENT", Client));
            // Worked: columns are listed in reverse mapping order, without TIE_INTERNE. NO gives
            // @CLIENT_<column>; TRUNC 60→35 gives LEFT(@CLIENT_NOM,35); VALUESTR(O'K) gives 'O''K'
            // with the quote doubled; VALUENUM(1) gives 1; SPLIT(1,9) gives SUBSTRING. RESTRICT
            // keeps the bare variable; a SELECT rule is wrapped in parentheses; CASE is copied as
            // written.
            Assert.Contains("INSERT INTO SBE.TIERS(TIE_DATCRE,TIE_ACTIF,TIE_PAYS,TIE_DEV,TIE_SIREN,TIE_SOC,TIE_TYPE,TIE_NOM,TIE_CODE) VALUES ("
                + "@CLIENT_CREATION,CASE WHEN @CLIENT_ETAT = 'A' THEN 1 ELSE 0 END,(SELECT P.ISO2 FROM SBE.PAYS P WHERE P.ISO3 = @CLIENT_PAYS),"
                + "@CLIENT_DEVISE,SUBSTRING(@CLIENT_SIRET,1,9),1,'O''K',LEFT(@CLIENT_NOM,35),@CLIENT_CODE)", sql);
            // CONCAT given on two rows of one column is added once; "@..." is a variable as it stands
            Assert.Contains("INSERT INTO SBE.TIERS_ADR(ADR_ORIGINE,ADR_CP,ADR_LIGNE,ADR_NUM,ADR_TIERS) VALUES (@UP_VAR_TRIGGER_TYPE,LEFT(@CLIENT_CP, 5),CONCAT(@CLIENT_RUE, ' ', @CLIENT_VILLE),1,@CLIENT_CODE)", sql);
            // RESTRICT checks the length before the INSERT
            Assert.Contains("IF LEN(@CLIENT_DEVISE) > 3\r\nBEGIN\r\n RAISERROR('DEVISE DATA IS TO LONG',16,1)".Replace("\r\n", Environment.NewLine), sql);
            // declarations: datetime without length, a type with its length as given, else the length appended; a source column is declared once
            Assert.Contains("DECLARE @CLIENT_CREATION datetime" + Environment.NewLine, sql);
            // DEVISE's type "char(3)" already has a length, so no length is appended.
            Assert.Contains("DECLARE @CLIENT_DEVISE char(3)" + Environment.NewLine, sql);
            // varchar with length 5 is declared as varchar(5), even though INTERNE never reaches
            // the INSERT.
            Assert.Contains("DECLARE @CLIENT_INTERNE varchar(5)" + Environment.NewLine, sql);
            // CODE is mapped in all three tables but declared once; splitting on '\n' works with
            // either newline style.
            Assert.Single(sql.Split('\n'), l => l.StartsWith("DECLARE @CLIENT_CODE "));
            // CANINSERT "0" keeps TIE_INTERNE out of the INSERT, though UPDATE still sets it.
            Assert.DoesNotContain("TIE_INTERNE", sql);
        }

        [Fact]
        public void Update_and_delete_use_keys_and_skip_what_they_cannot_set()
        {
            Recordset rs = Mapping("CLIENT", Client);
            string update = Trigger("UPDATE", rs);
            // keys go to WHERE (AND-joined, constant keys from VALUENUM), the rest to SET (CANINSERT is for inserts only);
            // another table's variable is skipped
            Assert.Contains("UPDATE SBE.TIERS SET TIE_INTERNE=@CLIENT_INTERNE,TIE_DATCRE=@CLIENT_CREATION,TIE_ACTIF=CASE WHEN @CLIENT_ETAT = 'A' THEN 1 ELSE 0 END,"
                + "TIE_PAYS=(SELECT P.ISO2 FROM SBE.PAYS P WHERE P.ISO3 = @CLIENT_PAYS),TIE_DEV=@CLIENT_DEVISE,TIE_SIREN=SUBSTRING(@CLIENT_SIRET,1,9),"
                + "TIE_TYPE='O''K',TIE_NOM=LEFT(@CLIENT_NOM,35) WHERE TIE_SOC = 1 AND TIE_CODE = @CLIENT_CODE", update);
            Assert.Contains("UPDATE SBE.TIERS_ADR SET ADR_CP=LEFT(@CLIENT_CP, 5),ADR_LIGNE=CONCAT(@CLIENT_RUE, ' ', @CLIENT_VILLE) WHERE ADR_NUM = 1 AND ADR_TIERS = @CLIENT_CODE", update);
            // ADR_ORIGINE, whose value is @UP_VAR_TRIGGER_TYPE, is left out of the UPDATE.
            Assert.DoesNotContain("ADR_ORIGINE", update);

            // a table whose only columns are keys gets no UPDATE at all
            string keysOnly = Trigger("UPDATE", Mapping("CLIENT", new[] { Client[0], Client[3], Client[10] }));
            AssertTSql(keysOnly);
            Assert.DoesNotContain("UPDATE SBE.", keysOnly);
            // Rows 16 and 17 are the two key rows of TIERS_CTC that use the formula; even with
            // FORMULITE set, no UPDATE is produced.
            string formulaKeysOnly = Trigger("UPDATE", Mapping("CLIENT", new[] { Client[16], Client[17] }));
            AssertTSql(formulaKeysOnly);
            Assert.DoesNotContain("UPDATE SBE.", formulaKeysOnly);

            // The UPDATE trigger consumed the Recordset, so it is rewound for the DELETE trigger.
            rs.MoveFirst();
            string delete = Trigger("DELETE", rs);
            // only key columns are fetched; the tables are emptied in the reverse order of the mapping
            Assert.Contains("SELECT Old.CODE FROM deleted Old", delete);
            int ctc = delete.IndexOf("DELETE FROM SBE.TIERS_CTC WHERE CTC_TIERS = @CLIENT_CODE");
            int adr = delete.IndexOf("DELETE FROM SBE.TIERS_ADR WHERE ADR_NUM = 1 AND ADR_TIERS = @CLIENT_CODE");
            int tie = delete.IndexOf("DELETE FROM SBE.TIERS WHERE TIE_SOC = 1 AND TIE_CODE = @CLIENT_CODE");
            // ctc >= 0 proves the first statement exists; the expected order TIERS_CTC, TIERS_ADR,
            // TIERS is the reverse of the NAME ordering.
            Assert.True(ctc >= 0 && ctc < adr && adr < tie, delete);
        }
    }
}
