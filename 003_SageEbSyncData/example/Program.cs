/*
 * Queries the mapping rows once into a single ADO recordset and reuses it for all five scripts,
 * each of which rewinds it before its body generator reads it. Arguments fall back to defaults by
 * position, so a later one can only be set when every earlier one is given. Each script goes
 * through Write, whose callback chains the header, body and footer calls of one shared SqlServer
 * instance on the same writer. With no mapping rows the program returns 1 and writes no script,
 * though the output folder already exists.
 */
using System;
using System.IO;
using System.Text;
using ADODB;
using Sage.Eb.Sync.Data;

// Does the caller's part of 003: reads the mapping rows of one source table from the database and
// writes its five SQL Server scripts: the INSERT, UPDATE and DELETE triggers, the migration
// procedure and the upgrade procedure.
// Usage: SyncDataExample.exe <out folder> [source table] [alias] [connection string]
class Program
{
    const string Columns = "NAME, ELM_INSERTED, ELM_INSERTED_NAT, ELM_INSERTED_LNG, ELM_TO_INSERT, ELM_TO_INSERT_LNG, "
        + "ELM_TO_INSERT_PK, ELM_TO_INSERT_CANINSERT, ELMRULES, FORMULITE, WINSERTED";

    static int Main(string[] args)
    {
        string outDir = Path.GetFullPath(args.Length > 0 ? args[0] : "scripts");
        string table = args.Length > 1 ? args[1] : "CLIENT";
        string alias = args.Length > 2 ? args[2] : "CLI";
        string dsn = args.Length > 3 ? args[3] : "Provider=SQLOLEDB;Data Source=127.0.0.1,3307;Initial Catalog=backend;User ID=backend;Password=backend";
        const string schema = "SBE", serial1 = "0x53424531", serial2 = "0x53424532", logSchema = "SBE", grantUser = "SBEUSER";
        Directory.CreateDirectory(outDir);

        var cn = new Connection();
        cn.Open(dsn);
        // The table name is bound as an ADO parameter rather than concatenated, and rows come
        // sorted by NAME then ORDRE for the generators.
        var cmd = new Command { ActiveConnection = cn, CommandText = "SELECT " + Columns + " FROM UP_SYNC_MAPPING WHERE TABSOURCE = ? ORDER BY NAME, ORDRE" };
        cmd.Parameters.Append(cmd.CreateParameter("TABSOURCE", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 64, table));
        object affected, missing = Type.Missing;
        Recordset rs = cmd.Execute(out affected, ref missing);
        if (rs.RecordCount == 0)
        {
            Console.WriteLine("no mapping rows for " + table);
            return 1;
        }

        var gen = new SqlServer();
        foreach (string type in new[] { "INSERT", "UPDATE", "DELETE" })
        {
            Write(outDir, "UP_" + alias + "_" + type + ".sql", sw =>
            {
                gen.TriggerHeader(table, type, ref sw, serial1, serial2, alias);
                // Rewinding is needed because an earlier body call may have left the cursor
                // elsewhere; each script must start from the first row.
                rs.MoveFirst();
                if (type == "INSERT") gen.TriggerBodyInsert(table, ref rs, ref sw, schema);
                else if (type == "UPDATE") gen.TriggerBodyUpdate(table, ref rs, ref sw, schema);
                else gen.TriggerBodyDelete(table, ref rs, ref sw, schema);
                gen.TriggerFooter(ref sw);
            });
        }
        Write(outDir, "UP_" + alias + "_MIGR.sql", sw =>
        {
            gen.ProcHeader(table, "MIGR", ref sw, serial1, alias);
            rs.MoveFirst();
            gen.ProcBodyMigr(table, ref rs, ref sw, schema, logSchema);
            gen.ProcFooter(ref sw, alias, grantUser);
        });
        Write(outDir, "UP_" + alias + "_UPGRADE.sql", sw =>
        {
            gen.ProcHeaderUpgrade(table, "UPGRADE", ref sw, serial1, alias);
            rs.MoveFirst();
            gen.ProcBodyUpgrade(table, ref rs, ref sw, schema, logSchema);
            gen.ProcFooterUpgrade(ref sw, alias, grantUser);
        });
        rs.Close();
        cn.Close();
        return 0;
    }

    /// <summary>
    /// The delegate lets each script supply only its content while Write owns creating and closing
    /// the file.
    /// </summary>
    delegate void Writer(StreamWriter sw);

    static void Write(string dir, string name, Writer write)
    {
        string path = Path.Combine(dir, name);
        // Passing false overwrites an existing file of that name; the using block closes the
        // writer even when the callback throws, in which case no written line is printed.
        using (var sw = new StreamWriter(path, false, Encoding.UTF8))
            write(sw);
        Console.WriteLine("written " + path);
    }
}
