using System;
using System.IO;
using System.Xml.XPath;
using System.Text.RegularExpressions;
using System.Collections;
using ADODB;

namespace Sage.Eb.Sync.Data
{
	/// <summary>
	/// Description résumée de SqlServer.
	/// </summary>
	public class SqlServer
	{

		/// <summary>
		/// Génère l'entete du script
		/// </summary>
		public void TriggerHeader(string p_strTabName, string p_strType, ref StreamWriter p_oStreamWriter, string p_strSerial1, string p_strSerial2, string p_strTabAlias)
		{
			//if exists (select 1 from sysobjects where id = object_id('MYTRIGGER') and type = 'TR')
			//drop trigger mytrigger
			p_oStreamWriter.WriteLine("if exists (select 1 from sysobjects where id = object_id('UP_"+ p_strTabAlias +"_"+ p_strType +"') and type = 'TR')");
			// Opens a trigger script for table p_strTabName that fires AFTER p_strType, whose text
			// is pasted in as is (e.g. INSERT). The trigger is named UP_<alias>_<type>, and any
			// trigger of that name is dropped first, so the script can be run again. Two blocks
			// are left open here: the IF @NUMROWS > 0 BEGIN and the BEGIN TRY. TriggerFooter
			// closes both, so a body method must be written between the two calls.
			p_oStreamWriter.WriteLine("BEGIN");
			p_oStreamWriter.WriteLine(" drop trigger UP_"+ p_strTabAlias +"_"+ p_strType);
			p_oStreamWriter.WriteLine("END");
			// GO ends the batch here because SQL Server requires CREATE TRIGGER to be the first
			// statement of its batch.
			p_oStreamWriter.WriteLine("GO");

			// create trigger mytrigger on dbo.clixx after INSERT
			p_oStreamWriter.WriteLine("CREATE TRIGGER UP_"+ p_strTabAlias +"_"+ p_strType +" ON "+ p_strTabName +" AFTER "+ p_strType);
			p_oStreamWriter.WriteLine("AS");
			p_oStreamWriter.WriteLine("DECLARE @NUMROWS INT");
			// @@ROWCOUNT must be read by the trigger's first statement, since any later statement
			// replaces it. At this point it holds the row count of the statement that fired the
			// trigger.
			p_oStreamWriter.WriteLine("SELECT @NUMROWS=@@ROWCOUNT");
			// When the firing statement touched no rows, the whole body is skipped.
			p_oStreamWriter.WriteLine("IF @NUMROWS >  0");
			// Closed by the last END that TriggerFooter writes, after the END_TRIGGER label.
			p_oStreamWriter.WriteLine("BEGIN");
			//Test s'il doit effectuer la traitement
			p_oStreamWriter.WriteLine("BEGIN TRY");
			p_oStreamWriter.WriteLine("   DECLARE @cntInfo varbinary(128)");
			// CONTEXT_INFO is a per-session value of up to 128 bytes, so every trigger fired
			// within the same session sees it.
			p_oStreamWriter.WriteLine("   SET @cntInfo = (SELECT CONTEXT_INFO())");
			// p_strSerial2 is pasted in as a SQL literal, so it must be valid T-SQL for a
			// varbinary comparison. On a match, the trigger jumps to END_TRIGGER (written by
			// TriggerFooter), skipping both the body and the CONTEXT_INFO resets.
			p_oStreamWriter.WriteLine("   IF @cntInfo = "+ p_strSerial2 +"");
			p_oStreamWriter.WriteLine("   BEGIN");
			p_oStreamWriter.WriteLine("     GOTO END_TRIGGER");
			p_oStreamWriter.WriteLine("   END");

			//SET NOCOUNT ON
			p_oStreamWriter.WriteLine("   SET NOCOUNT ON");
			// NOCOUNT stops the body's own statements from sending row-count messages. The
			// session's CONTEXT_INFO is then set to p_strSerial1 while the body runs. Triggers
			// fired by the body's writes see this value, and any trigger generated with it as its
			// p_strSerial2 skips its work. TriggerFooter sets it back to 0x00000000 on both the
			// success and the error path.
			p_oStreamWriter.WriteLine("   SET CONTEXT_INFO "+ p_strSerial1 +";");
		}

        #region triggerbody
        /// <summary>
        /// Genere le code du trigger d'insertion
        /// </summary>
        public void TriggerBodyInsert(string p_strXPath, ref XPathNavigator p_oNav, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strHolding)
		{
			String l_strWhere=null;
			// Writes a hand-written body instead of a generated one: the string value of the first
			// node matched by p_strXPath. SelectSingleNode returns null when nothing matches, so a
			// wrong path throws a NullReferenceException here, before anything is written.
			l_strWhere = p_oNav.SelectSingleNode(p_strXPath).Value.ToString();
			// With schema S, a node text of SELECT * FROM $UNI_SCHEMA$.T becomes SELECT * FROM
			// S.T.
			l_strWhere = l_strWhere.Replace("$UNI_SCHEMA$", p_strSchema);
			// Both schema placeholders take the same p_strSchema value. Replace is case-sensitive
			// and changes every occurrence.
			l_strWhere = l_strWhere.Replace("$SYS_SCHEMA$", p_strSchema);
			// Any other $...$ token stays in the output unchanged.
			l_strWhere = l_strWhere.Replace("$UNI_HOLDING$", p_strHolding);
			// The text is written as one block with no GO, so it runs inside the header's open TRY
			// block and must be valid there.
			p_oStreamWriter.WriteLine(l_strWhere);
		}
		/// <summary>
		/// Genere le code du trigger d'insertion
		/// </summary>
		public void TriggerBodyInsert(string p_strTabName, ref Recordset p_oRs, ref StreamWriter p_oStreamWriter,string p_strSchema)
		{
			// Generates the INSERT trigger body from mapping rows. Each row names a target table
			// (NAME), a target column (ELM_TO_INSERT), and how to fill that column (ELMRULES),
			// possibly through a source column ELM_INSERTED of p_strTabName. The recordset must be
			// positioned on its first row, must allow MoveLast and MoveFirst, must report its
			// RecordCount, and must have its rows grouped by NAME. The output opens a cursor over
			// the trigger's inserted rows and writes one INSERT per target table for each of them.
			Hashtable m_hashVar = new Hashtable(50);

			// Pass 1 declares one T-SQL variable per distinct source column. It starts at the
			// current row, since no MoveFirst comes before it.
			while (!p_oRs.EOF)
			{
				// Rows without a source column are skipped. The ContainsKey test declares a column
				// used by several rows only once, which matters because T-SQL rejects declaring
				// the same variable twice.
				if (p_oRs.get_Collect("ELM_INSERTED")!=System.DBNull.Value && !m_hashVar.ContainsKey(p_oRs.get_Collect("ELM_INSERTED").ToString()))
				{
					// This is an exact, case-sensitive match: only a type written as datetime is
					// declared without a length.
					if (string.Compare(p_oRs.get_Collect("ELM_INSERTED_NAT").ToString(),"datetime") == 0)
					{
						p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
					}
					else
					{
						// A type that already carries its size, such as decimal(10,2), is used as
						// given.
						if (p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains("(") && p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains(")"))
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
						}
						else
						{
							// Any other type gets the source length appended. For example, table
							// CLI, column CODE, type varchar and length 10 give DECLARE @CLI_CODE
							// varchar(10).
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT") + "(" + p_oRs.get_Collect("ELM_INSERTED_LNG") + ")");
						}
					}
					// The table maps each source column to its variable, here CODE to @CLI_CODE.
					// The Rule helpers look values up in it, so every source column a rule refers
					// to must have passed through this loop.
					m_hashVar.Add(p_oRs.get_Collect("ELM_INSERTED").ToString() ,"@"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED").ToString());
				}
				p_oRs.MoveNext();
			}
			// Every generated body declares @UP_VAR_TRIGGER_TYPE; this one sets it to INSERT.
			// Expressions pasted in from ELMRULES or FORMULITE can read it.
			p_oStreamWriter.WriteLine("DECLARE @UP_VAR_TRIGGER_TYPE VARCHAR(10)");
			p_oStreamWriter.WriteLine("SET @UP_VAR_TRIGGER_TYPE = 'INSERT'");
				
			//on crée la liste SELECT et FETCH
			IDictionaryEnumerator myEnumerator=null;
			String l_strFetch="";
			String l_strSelect="";
			// The SELECT and FETCH lists are built in one pass over the Hashtable and both
			// prepend, so the n-th column selected always lands in the n-th variable, even though
			// the Hashtable's order is unspecified. If CODE then NOM are enumerated, the lists
			// become New.NOM,New.CODE and @CLI_NOM,@CLI_CODE.
			myEnumerator=m_hashVar.GetEnumerator();
			while (myEnumerator.MoveNext())
			{
				if (string.IsNullOrEmpty(l_strSelect))
				{
					l_strSelect = "New."+ myEnumerator.Key;
				}
				else
				{
					l_strSelect = "New."+ myEnumerator.Key + ","+ l_strSelect;
				}
				if (string.IsNullOrEmpty(l_strFetch))
				{
					l_strFetch = myEnumerator.Value.ToString() ;
				}			
				else
				{
					l_strFetch = myEnumerator.Value.ToString() + ","+ l_strFetch ;
				}
			}

			// WINSERTED is read from the last row only; a filter on any other row is ignored.
			p_oRs.MoveLast();
			// The cursor reads the inserted pseudo-table under the alias New. A WINSERTED filter
			// is kept only if it names the table followed by a dot, and every occurrence of the
			// table name is replaced by New. For table CLI, CLI.TYPE = 1 becomes WHERE New.TYPE =
			// 1.
			p_oStreamWriter.WriteLine("DECLARE curTi"+ p_strTabName +" CURSOR LOCAL FOR SELECT "+ l_strSelect +" FROM inserted New"+ (p_oRs.get_Collect("WINSERTED") != System.DBNull.Value && p_oRs.get_Collect("WINSERTED").ToString().Contains(p_strTabName +".") ? " WHERE " +  p_oRs.get_Collect("WINSERTED").ToString().Replace(p_strTabName,"New") : ""));

			// Rewinds for pass 2, which again needs every row from the first one.
			p_oRs.MoveFirst();

			p_oStreamWriter.WriteLine("OPEN curTi"+ p_strTabName);
			// The first fetch is written before the WHILE. A second fetch, written after pass 2,
			// ends each turn of the loop, and @@FETCH_STATUS becomes non-zero once the rows run
			// out.
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine("WHILE (@@FETCH_STATUS = 0)");
			p_oStreamWriter.WriteLine(" BEGIN");

			String l_strTableName="";
			String l_strInsertField="";
			String l_strInsertValue="";
			// The last-row test below compares the loop counter with this count. ADO reports -1
			// when a recordset cannot tell its count, and in that case no final flush would ever
			// be written.
			int l_intRecordsetCount = (int)p_oRs.RecordCount;
			int l_intLoop=0;
			// These three locals hold the state of the nested cursor opened for FORMULITE rows:
			// its FETCH list, whether it still has to be opened, and the number that names it.
			string l_strInsForm="";
			bool l_bolFirst=true;
			string l_strRandom="";
			// For each group of rows sharing a NAME, pass 2 builds a field list and a value list,
			// and writes them as one INSERT when the group ends.
			while (!p_oRs.EOF)
			{
				// A change of NAME ends the previous group, which is why rows must arrive grouped
				// by target table. The empty-name test stops the first row from flushing anything.
				if ( !String.IsNullOrEmpty(l_strTableName) && string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0)
				{
					// The lists are reset right after writing, so the next group starts empty.
					p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
					l_strInsertField="";
					l_strInsertValue="";
				}

				l_strTableName = p_oRs.get_Collect("NAME").ToString();

				// Rows without FORMULITE take their values only from the outer cursor's variables
				// and from constants.
				if (p_oRs.get_Collect("FORMULITE") == System.DBNull.Value)
				{
					// Only rows flagged 1 in ELM_TO_INSERT_CANINSERT add a column. Other rows add
					// nothing but still count toward the last-row test.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						// Dispatches on the rule text. NO, RESTRICT and TRUNC must match whole;
						// the other rules are recognised by a case-sensitive prefix. Text that
						// matches none of them adds no column.
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							// Rule text starting with @ is used verbatim as the value expression,
							// for example @CLI_CODE, and is prepended together with its column in
							// the same way the helpers do.
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SPLIT("))
						{
							RuleSplit(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"RESTRICT") == 0)
						{
							// RESTRICT writes its length check to the stream at once, so the check
							// lands before the INSERT that is written when the group ends.
							RuleRestrict(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar, ref p_oStreamWriter);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					// The last row cannot end its group through a NAME change, so its group is
					// written here. This test sits inside the plain branch, so it fires only when
					// the last row has no FORMULITE; the other branch has its own test.
					if (l_intLoop == l_intRecordsetCount -1)
					{
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						l_strInsertField="";
						l_strInsertValue="";
					}
				}
				else
				{
					// The first FORMULITE row opens a nested cursor. Every row after it, whatever
					// its NAME, is written inside that loop until the last row closes it.
					if (l_bolFirst)
					{
						l_bolFirst=false;
						// FORMULITE holds declarations, a semicolon and a query. In T.A int,T.B
						// varchar(5);SELECT A,B FROM T, the part before the first semicolon is
						// split on commas into T.A int and T.B varchar(5).
						String[] arrFormTableVar = p_oRs.get_Collect("FORMULITE").ToString().Substring(0,p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")).Split(',');
						Random rnd = new Random();
						// A pseudo-random number names the nested cursor curTi<number>, so its
						// name differs from the outer cursor curTi<table>.
						l_strRandom=rnd.Next(rnd.GetHashCode() & int.MaxValue).ToString();
				
	

						// Each declaration becomes a variable with its dots turned into
						// underscores, as in DECLARE @T_A int. The name before the first space
						// joins the FETCH list in declaration order (@T_A,@T_B), and that order
						// must match the column order of the query.
						for (int x=0;x<arrFormTableVar.Length;x++)
						{
							//on crée la liste DECLARE , SELECT et FETCH
							p_oStreamWriter.WriteLine("DECLARE @"+ arrFormTableVar[x].Replace(".","_"));
							if (string.IsNullOrEmpty(l_strInsForm))
							{
								l_strInsForm = "@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}			
							else
							{
								l_strInsForm = l_strInsForm + ",@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}
						}
						//on crée la liste FROM 
						p_oStreamWriter.WriteLine("DECLARE curTi"+ l_strRandom +" CURSOR LOCAL FOR "+ p_oRs.get_Collect("FORMULITE").ToString().Substring(p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")+1));
						// Everything after the first semicolon is the cursor's query. The nested
						// loop stays open across the following rows.
						p_oStreamWriter.WriteLine("OPEN curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("while (@@FETCH_STATUS = 0)");
						p_oStreamWriter.WriteLine("BEGIN");
					}

					// Same dispatch as the plain branch, except that SPLIT( and RESTRICT are not
					// handled, so such rows add nothing here.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					// The nested loop's INSERT, FETCH and END are written only on the recordset's
					// last row. For the written BEGIN and END to pair up, FORMULITE rows therefore
					// need to come last. A NAME change among them is flushed inside the loop by
					// the test at the top.
					if (l_intLoop == l_intRecordsetCount -1)
					{
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						l_strInsertField="";
						l_strInsertValue="";
						// Fetches the nested cursor's next row before END, so its WHILE sees
						// @@FETCH_STATUS change.
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("END");
						p_oStreamWriter.WriteLine("CLOSE curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ l_strRandom);
						// Resetting the flag and the FETCH list lets a later FORMULITE row open a
						// fresh nested cursor.
						l_bolFirst = true;
						l_strInsForm="";
					}
				}
				l_intLoop+=1;
				p_oRs.MoveNext();
			}

			// Closes the outer loop opened before pass 2: fetch the next inserted row, end the
			// WHILE, then CLOSE and DEALLOCATE the LOCAL cursor.
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine(" END");
			p_oStreamWriter.WriteLine("CLOSE curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ p_strTabName);

		}

		/// <summary>
		/// Genere le code du trigger de delete
		/// </summary>
		public void TriggerBodyDelete(string p_strXPath, ref XPathNavigator p_oNav, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strHolding)
		{
			String l_strWhere=null;
			// Same placeholder copy as the XPath form of TriggerBodyInsert, used here for a delete
			// trigger.
			l_strWhere = p_oNav.SelectSingleNode(p_strXPath).Value.ToString();
			l_strWhere = l_strWhere.Replace("$UNI_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$SYS_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$UNI_HOLDING$", p_strHolding);
			p_oStreamWriter.WriteLine(l_strWhere);
		}

		/// <summary>
		/// Genere le code du trigger de delete
		/// </summary>
		public void TriggerBodyDelete(string p_strTabName, ref Recordset p_oRs, ref StreamWriter p_oStreamWriter,string p_strSchema)
		{

			// Generates the DELETE trigger body. For each row of the deleted pseudo-table it
			// writes one DELETE per target table, matching on key columns only. The recordset has
			// the same requirements as in the INSERT form: positioned on its first row,
			// scrollable, with a known RecordCount and rows grouped by NAME.
			Hashtable m_hashVar = new Hashtable(50);

			while (!p_oRs.EOF)
			{
				// Only key rows (ELM_TO_INSERT_PK = 1) that have a source column get a variable,
				// because only they feed the WHERE clauses. The type rules for the declaration are
				// the same as for inserts.
				if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"1") == 0 && p_oRs.get_Collect("ELM_INSERTED")!=System.DBNull.Value && !m_hashVar.ContainsKey(p_oRs.get_Collect("ELM_INSERTED").ToString()))
				{
					if (string.Compare(p_oRs.get_Collect("ELM_INSERTED_NAT").ToString(),"datetime") == 0)
					{
						p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
					}
					else
					{
						if (p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains("(") && p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains(")"))
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
						}
						else
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT") + "(" + p_oRs.get_Collect("ELM_INSERTED_LNG") + ")");
						}
					}
					m_hashVar.Add(p_oRs.get_Collect("ELM_INSERTED").ToString() ,"@"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED").ToString());
				}
				p_oRs.MoveNext();
			}
			// Sets @UP_VAR_TRIGGER_TYPE to DELETE for any pasted expression that reads it.
			p_oStreamWriter.WriteLine("DECLARE @UP_VAR_TRIGGER_TYPE VARCHAR(10)");
			p_oStreamWriter.WriteLine("SET @UP_VAR_TRIGGER_TYPE = 'DELETE'");
				
			//on crée la liste SELECT et FETCH
			IDictionaryEnumerator myEnumerator=null;
			String l_strFetch="";
			String l_strSelect="";
			myEnumerator=m_hashVar.GetEnumerator();
			// SELECT and FETCH entries are prepended in the same enumeration, as for inserts, but
			// they read through the alias Old.
			while (myEnumerator.MoveNext())
			{
				if (string.IsNullOrEmpty(l_strSelect))
				{
					l_strSelect = "Old."+ myEnumerator.Key;
				}
				else
				{
					l_strSelect = "Old."+ myEnumerator.Key + ","+ l_strSelect;
				}
				if (string.IsNullOrEmpty(l_strFetch))
				{
					l_strFetch = myEnumerator.Value.ToString() ;
				}			
				else
				{
					l_strFetch = myEnumerator.Value.ToString() + ","+ l_strFetch ;
				}
			}

			// The cursor reads every deleted row; no WINSERTED filter is applied to deletes.
			p_oStreamWriter.WriteLine("DECLARE curTi"+ p_strTabName +" CURSOR LOCAL FOR SELECT "+ l_strSelect +" FROM deleted Old");

			p_oStreamWriter.WriteLine("OPEN curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine("WHILE (@@FETCH_STATUS = 0)");
			p_oStreamWriter.WriteLine(" BEGIN");
			// The count is read before the rewind, and the last-row test below depends on it.
			int l_intRecordsetCount = (int)p_oRs.RecordCount;
			int l_intLoop=0;

			// Pass 1 left the recordset at EOF, so pass 2 rewinds.
			p_oRs.MoveFirst();
			String l_strTableName = "";
			String l_strWhere = "";
			// Collects every DELETE for one fetched row; they are all written in one go after the
			// loop.
			String l_strDeleteTab="";

			while (!p_oRs.EOF)
			{

				if ( !String.IsNullOrEmpty(l_strTableName) && string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0)
				{
					// Each finished group is prepended, so the DELETEs come out in the reverse of
					// the row order. Groups A then B give DELETE FROM s.B ... followed by DELETE
					// FROM s.A ....
					l_strDeleteTab = " DELETE FROM "+ p_strSchema +"."+ l_strTableName +" WHERE "+ l_strWhere + Environment.NewLine + l_strDeleteTab;
					l_strWhere="";
					
				}

				l_strTableName = p_oRs.get_Collect("NAME").ToString();


				// Only key rows add to the WHERE clause; other rows only count toward the last-row
				// test.
				if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"1") == 0)
				{
					// A key with no source column is matched against a constant from VALUESTR( or
					// VALUENUM(. Any other rule adds nothing.
					if (p_oRs.get_Collect("ELM_INSERTED")==System.DBNull.Value)
					{
						if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strWhere, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strWhere, ref p_oRs);
						}
					}
					else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT") && p_oRs.get_Collect("ELM_INSERTED_LNG").ToString() != p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString())
					{
						// A SELECT rule is used only when the source and target lengths differ,
						// and it becomes the condition target=(subquery). When the lengths are
						// equal, the key is compared with its source variable below.
						RuleSelect(ref l_strWhere, ref p_oRs);
					}
					else
					{
						if (string.IsNullOrEmpty(l_strWhere))
						{
							// Conditions are joined with AND, newest first. Keys CODE then SOC
							// give SOC = @CLI_SOC AND CODE = @CLI_CODE.
							l_strWhere = p_oRs.get_Collect("ELM_TO_INSERT") +" = "+  m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() ;
						}
						else
						{
							l_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+ m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString()+  " AND " + l_strWhere;
						}
					}
				}

				// Flushes the last group, since no NAME change follows it.
				if (l_intLoop == l_intRecordsetCount -1)
				{
					l_strDeleteTab = " DELETE FROM "+ p_strSchema +"."+ l_strTableName + " WHERE "+ l_strWhere + Environment.NewLine + l_strDeleteTab;
					l_strWhere="";
				}
				l_intLoop+=1;
				p_oRs.MoveNext();
			}
			// All the DELETEs for the current deleted row sit inside the WHILE loop, before the
			// next FETCH.
			p_oStreamWriter.WriteLine(l_strDeleteTab);

			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine(" END");
			p_oStreamWriter.WriteLine("CLOSE curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ p_strTabName);

		}

		/// <summary>
		/// Genere le code du trigger de update
		/// </summary>
		public void TriggerBodyUpdate(string p_strXPath, ref XPathNavigator p_oNav, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strHolding)
		{
			String l_strWhere=null;
			// Same placeholder copy as the other XPath bodies, used here for an update trigger.
			l_strWhere = p_oNav.SelectSingleNode(p_strXPath).Value.ToString();
			l_strWhere = l_strWhere.Replace("$UNI_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$SYS_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$UNI_HOLDING$", p_strHolding);
			p_oStreamWriter.WriteLine(l_strWhere);
		}

		/// <summary>
		/// Genere le code du trigger d'update
		/// </summary>
		public void TriggerBodyUpdate(string p_strTabName, ref Recordset p_oRs, ref StreamWriter p_oStreamWriter,string p_strSchema)
		{

			// Generates the UPDATE trigger body. For each row of inserted, it writes one UPDATE
			// per target table, with a SET list built from non-key rows and a WHERE list built
			// from key rows. The recordset has the same requirements as in the INSERT form.
			Hashtable m_hashVar = new Hashtable(50);

			while (!p_oRs.EOF)
			{
				// Pass 1 declares a variable for every source column, keys and non-keys alike,
				// using the same type rules.
				if (p_oRs.get_Collect("ELM_INSERTED")!=System.DBNull.Value && !m_hashVar.ContainsKey(p_oRs.get_Collect("ELM_INSERTED").ToString()))
				{
					if (string.Compare(p_oRs.get_Collect("ELM_INSERTED_NAT").ToString(),"datetime") == 0)
					{
						p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
					}
					else
					{
						if (p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains("(") && p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains(")"))
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
						}
						else
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT") + "(" + p_oRs.get_Collect("ELM_INSERTED_LNG") + ")");
						}
					}
					m_hashVar.Add(p_oRs.get_Collect("ELM_INSERTED").ToString() ,"@"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED").ToString());
				}
				p_oRs.MoveNext();
			}
			p_oStreamWriter.WriteLine("DECLARE @UP_VAR_TRIGGER_TYPE VARCHAR(10)");
			// Sets the type variable to UPDATE for pasted expressions.
			p_oStreamWriter.WriteLine("SET @UP_VAR_TRIGGER_TYPE = 'UPDATE'");
				
			//on crée la liste SELECT et FETCH
			IDictionaryEnumerator myEnumerator=null;
			String l_strFetch="";
			String l_strSelect="";
			myEnumerator=m_hashVar.GetEnumerator();
			while (myEnumerator.MoveNext())
			{
				if (string.IsNullOrEmpty(l_strSelect))
				{
					l_strSelect = "New."+ myEnumerator.Key;
				}
				else
				{
					l_strSelect = "New."+ myEnumerator.Key + ","+ l_strSelect;
				}
				if (string.IsNullOrEmpty(l_strFetch))
				{
					l_strFetch = myEnumerator.Value.ToString() ;
				}			
				else
				{
					l_strFetch = myEnumerator.Value.ToString()+ ","+ l_strFetch ;
				}
			}

			// Unlike the INSERT form, WINSERTED is taken from the first row here, because the
			// recordset is rewound before it is read.
			p_oRs.MoveFirst();

			// The cursor reads the inserted pseudo-table, which holds the new values, so the key
			// conditions below compare with each key's value after the update.
			p_oStreamWriter.WriteLine("DECLARE curTi"+ p_strTabName +" CURSOR LOCAL FOR SELECT "+ l_strSelect +" FROM inserted New" + (p_oRs.get_Collect("WINSERTED") != System.DBNull.Value && p_oRs.get_Collect("WINSERTED").ToString().Contains(p_strTabName +".") ? " WHERE " +  p_oRs.get_Collect("WINSERTED").ToString().Replace(p_strTabName,"New") : ""));

			p_oStreamWriter.WriteLine("OPEN curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine("WHILE (@@FETCH_STATUS = 0)");
			p_oStreamWriter.WriteLine(" BEGIN");
			String l_strTableName="";
			String l_strUpdateField="";
			String l_strUpdateWhere="";
			int l_intRecordsetCount = (int)p_oRs.RecordCount;
			int l_intLoop=0;
			string l_strUpdForm="";
			bool l_bolFirst=true;
			string l_strRandom="";

			while (!p_oRs.EOF)
			{
				// At a NAME change, an UPDATE is written only if the SET list holds something.
				// Both lists are reset either way.
				if (!string.IsNullOrEmpty(l_strTableName) && string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0)
				{
					if (!String.IsNullOrEmpty(l_strUpdateField))
					{
						p_oStreamWriter.WriteLine("UPDATE "+ p_strSchema + "." + l_strTableName + " SET "+ l_strUpdateField +" WHERE " + l_strUpdateWhere);
					}
					l_strUpdateField="";
					l_strUpdateWhere="";
				}

				l_strTableName = p_oRs.get_Collect("NAME").ToString();
				// Rows whose FORMULITE is empty, or mentions this table followed by a dot, use
				// only the outer cursor, and their FORMULITE is not used. Only the other rows open
				// a nested cursor.
				if (p_oRs.get_Collect("FORMULITE") == System.DBNull.Value || p_oRs.get_Collect("FORMULITE").ToString().Contains(p_strTabName +"."))
				{
					// Non-key rows (ELM_TO_INSERT_PK = 0) feed the SET list.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"0") == 0)
					{
						// A rule containing @ is used only if it mentions a variable of this
						// trigger's table (@<table>_). Rules that refer to other variables are
						// skipped here.
						if (!p_oRs.get_Collect("ELMRULES").ToString().Contains("@") || p_oRs.get_Collect("ELMRULES").ToString().Contains("@"+ p_strTabName +"_"))
						{
							if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
							{
								RuleNo(ref l_strUpdateField, ref p_oRs, ref m_hashVar);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
							{
								if (String.IsNullOrEmpty(l_strUpdateField))
								{
									// A rule starting with @ is assigned as is, for example
									// CODE=@CLI_CODE.
									l_strUpdateField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_oRs.get_Collect("ELMRULES");
								}
								else
								{
									l_strUpdateField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_oRs.get_Collect("ELMRULES") +","+  l_strUpdateField;
								}
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SPLIT("))
							{
								RuleSplit(ref l_strUpdateField, ref p_oRs, ref m_hashVar);
							}
							else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"RESTRICT") == 0)
							{
								RuleRestrict(ref l_strUpdateField,ref p_oRs, ref m_hashVar, ref p_oStreamWriter);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
							{
								RuleSelectU(ref l_strUpdateField, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
							{
								RuleValueStrU(ref l_strUpdateField, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
							{
								RuleValueNumU(ref l_strUpdateField, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
							{
								RuleCase(ref l_strUpdateField, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
							{
								RuleConcat(ref l_strUpdateField, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
							{
								RuleLeft(ref l_strUpdateField, ref p_oRs);
							}
							else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
							{
								RuleTrunc(ref l_strUpdateField, ref p_oRs, ref m_hashVar);
							}
						}
					}
					// Key rows (ELM_TO_INSERT_PK = 1) feed the WHERE list. A PK value other than 0
					// or 1 puts the row in neither list.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"1") == 0)
					{
						// Without a source column, the key is matched against VALUESTR(, VALUENUM(
						// or SELECT text.
						if (p_oRs.get_Collect("ELM_INSERTED")==System.DBNull.Value)
						{
							if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
							{
								RuleValueStr(ref l_strUpdateWhere, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
							{
								RuleValueNum(ref l_strUpdateWhere, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
							{
								RuleSelect(ref l_strUpdateWhere, ref p_oRs);
							}
						}
						else if (string.IsNullOrEmpty(l_strUpdateWhere))
						{
							// Otherwise the key is compared with its variable, and conditions are
							// joined with AND, newest first.
							l_strUpdateWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+  m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() ;
						}
						else
						{
							l_strUpdateWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+ m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString()+  " AND " +l_strUpdateWhere;
						}
					}

					// Flushes the last group under the same rule: only when the SET list is not
					// empty.
					if (l_intLoop == l_intRecordsetCount-1)
					{
						if (!string.IsNullOrEmpty(l_strUpdateField))
						{
							p_oStreamWriter.WriteLine("UPDATE "+ p_strSchema + "." + l_strTableName +" SET "+ l_strUpdateField +" WHERE "+l_strUpdateWhere);
						}
						l_strUpdateField="";
						l_strUpdateWhere="";
					}
				}
				else
				{
					// As for inserts, the first such row opens a nested cursor over the FORMULITE
					// query, and that cursor is closed only on the recordset's last row.
					if (l_bolFirst)
					{
						l_bolFirst = false;
						String[] arrFormTableVar = p_oRs.get_Collect("FORMULITE").ToString().Substring(0,p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")).Split(',');
					

						Random rnd = new Random();
						l_strRandom=rnd.Next(rnd.GetHashCode() & int.MaxValue).ToString();

						for (int x=0;x<arrFormTableVar.Length;x++)
						{
							//on crée la liste DECLARE , SELECT et FETCH
							p_oStreamWriter.WriteLine("DECLARE @"+ arrFormTableVar[x].Replace(".","_"));
							if (string.IsNullOrEmpty(l_strUpdForm))
							{
								l_strUpdForm = "@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}			
							else
							{
								l_strUpdForm = l_strUpdForm + ",@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}
						}
						//on crée la liste FROM 
						p_oStreamWriter.WriteLine("DECLARE curTi"+ l_strRandom +" CURSOR LOCAL FOR "+ p_oRs.get_Collect("FORMULITE").ToString().Substring(p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")+1));
						p_oStreamWriter.WriteLine("OPEN curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strUpdForm);
						p_oStreamWriter.WriteLine("while (@@FETCH_STATUS = 0)");
						p_oStreamWriter.WriteLine("BEGIN");

					}

					// The @ filter of the plain branch is not applied here, and SPLIT( and
					// RESTRICT are not handled.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"0") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strUpdateField, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strUpdateField))
							{
								l_strUpdateField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_oRs.get_Collect("ELMRULES");
							}
							else
							{
								l_strUpdateField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_oRs.get_Collect("ELMRULES") +","+  l_strUpdateField;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strUpdateField, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strUpdateField, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strUpdateField, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelectU(ref l_strUpdateField, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStrU(ref l_strUpdateField, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNumU(ref l_strUpdateField, ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strUpdateField, ref p_oRs, ref m_hashVar);
						}
					}
					// Key rows build the WHERE list exactly as in the plain branch.
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_PK").ToString(),"1") == 0)
					{
						if (p_oRs.get_Collect("ELM_INSERTED")==System.DBNull.Value)
						{
							if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
							{
								RuleValueStr(ref l_strUpdateWhere, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
							{
								RuleValueNum(ref l_strUpdateWhere, ref p_oRs);
							}
							else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
							{
								RuleSelect(ref l_strUpdateWhere, ref p_oRs);
							}
						}
						else if (string.IsNullOrEmpty(l_strUpdateWhere))
						{
							l_strUpdateWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+  m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString();
						}
						else
						{
							l_strUpdateWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+ m_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString()+  " AND " +l_strUpdateWhere;
						}
					}

					// No UPDATE is written when the SET list is empty. Only the SET list is
					// cleared here, so the WHERE clause carries on to any following group.
					if (l_intLoop == l_intRecordsetCount-1)
					{
						if (!string.IsNullOrEmpty(l_strUpdateField))
						{
							p_oStreamWriter.WriteLine("UPDATE "+ p_strSchema + "." + l_strTableName +" SET "+ l_strUpdateField +" WHERE "+l_strUpdateWhere);
						}
						l_strUpdateField="";
						// Fetches the nested cursor's next row, ends its loop and releases it. The
						// flag and the FETCH list are reset so a later FORMULITE row can open
						// another nested cursor.
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strUpdForm);
						p_oStreamWriter.WriteLine("END");
						p_oStreamWriter.WriteLine("CLOSE curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ l_strRandom);
						l_bolFirst=true;
						l_strUpdForm="";
					}
				}
				
				l_intLoop+=1;
				p_oRs.MoveNext();
			}

			// Closes the outer loop over the inserted rows.
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine(" END");
			p_oStreamWriter.WriteLine("CLOSE curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ p_strTabName);

		}

		/// <summary>
		/// Genere le code de fin du trigger
		/// </summary>
		/// <param name="p_oStreamWriter"></param>
		public void TriggerFooter(ref StreamWriter p_oStreamWriter)
		{
			// Closes what TriggerHeader opened. On success, CONTEXT_INFO is reset to 0x00000000
			// before END TRY.
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine("END TRY");
			p_oStreamWriter.WriteLine("BEGIN CATCH");
			// The CATCH resets it as well, so a failed body does not leave p_strSerial1 in the
			// session for later statements.
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine(" DECLARE @varError nvarchar(1024)");
			p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
			// The error message is raised again at severity 16, so the firing statement fails with
			// the body's message; the original error number is not kept.
			p_oStreamWriter.WriteLine("	RAISERROR(@varError,16,1)");
			p_oStreamWriter.WriteLine("END CATCH");
			// Target of the GOTO that TriggerHeader writes for a matching CONTEXT_INFO.
			p_oStreamWriter.WriteLine("END_TRIGGER:");
			p_oStreamWriter.WriteLine("END"); //if @NUMROWS > 0
			// GO ends the trigger's batch, so another script can follow in the same file.
			p_oStreamWriter.WriteLine("GO");

		}
		#endregion

		#region upgradeFile

		/// <summary>
		/// Génère l'entete du script
		/// </summary>
		public void ProcHeaderUpgrade(string p_strTabName, string p_strType, ref StreamWriter p_oStreamWriter, string p_strSerial1, string p_strTabAlias)
		{
			// Opens the upgrade procedure UP_<alias>_UPGRADE, dropping any procedure of that name
			// first. ProcFooterUpgrade closes the TRY opened here, and a ProcBodyUpgrade body or
			// an XPath body goes in between.
			p_oStreamWriter.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_"+ p_strTabAlias + "_UPGRADE' AND type = 'P')");
			p_oStreamWriter.WriteLine("BEGIN");
			p_oStreamWriter.WriteLine(" DROP PROCEDURE UP_"+ p_strTabAlias + "_UPGRADE");
			p_oStreamWriter.WriteLine("END");
			// GO lets CREATE PROCEDURE start its own batch, as SQL Server requires.
			p_oStreamWriter.WriteLine("GO");


			p_oStreamWriter.WriteLine("CREATE PROCEDURE UP_"+ p_strTabAlias + "_UPGRADE");
			p_oStreamWriter.WriteLine("AS ");
			// @varError is declared once at procedure level because the CATCH blocks written by
			// the body and by the footer all assign it.
			p_oStreamWriter.WriteLine("DECLARE @varError nvarchar(1024)");
			p_oStreamWriter.WriteLine("BEGIN TRY");

			// Same CONTEXT_INFO mark as in the triggers: triggers fired by the procedure's inserts
			// see p_strSerial1, and any trigger generated with it as its serial2 skips its work.
			p_oStreamWriter.WriteLine("   SET CONTEXT_INFO "+ p_strSerial1 +";");
		}

		/// <summary>
		/// Genere le code de fin de la procédure d'upgrade
		/// </summary>
		/// <param name="p_oStreamWriter"></param>
		/// <param name="p_strTabAlias"></param>
		/// <param name="p_strSysGrantUser"></param>
		public void ProcFooterUpgrade(ref StreamWriter p_oStreamWriter, string p_strTabAlias, string p_strSysGrantUser)
		{
			// Closes the procedure's TRY with the same reset and re-raise as TriggerFooter, but
			// without the END_TRIGGER label.
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine("END TRY");
			p_oStreamWriter.WriteLine("BEGIN CATCH");
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
			p_oStreamWriter.WriteLine("	RAISERROR(@varError,16,1)");
			p_oStreamWriter.WriteLine("END CATCH");
			// GO ends CREATE PROCEDURE, so the GRANT and EXECUTE that follow are not part of its
			// body.
			p_oStreamWriter.WriteLine("GO");
			// p_strSysGrantUser is pasted in as the grantee, and the grant names the dbo schema.
			p_oStreamWriter.WriteLine("GRANT EXECUTE ON OBJECT::dbo.UP_"+ p_strTabAlias + "_UPGRADE" +" TO "+ p_strSysGrantUser);
			p_oStreamWriter.WriteLine("GO");
			// The procedure runs as soon as it is created, so executing the script performs the
			// upgrade.
			p_oStreamWriter.WriteLine("EXECUTE UP_"+ p_strTabAlias + "_UPGRADE");
			p_oStreamWriter.WriteLine("GO");
		}

		/// <summary>
		/// Genere le code du proc storé de migration
		/// </summary>
		public void ProcBodyUpgrade(string p_strTabName, ref Recordset p_oRs, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strSchMigrLog)
		{
			// Builds the upgrade procedure's body. It follows the recordset form of
			// TriggerBodyInsert, with two differences. The cursor reads the source table itself
			// instead of inserted. Each group's INSERT runs in its own TRY/CATCH, which logs the
			// error into <p_strSchMigrLog>.UP_MIGR_LOG and goes on with the next source row.
			Hashtable m_hashVar = new Hashtable(50);

			while (!p_oRs.EOF)
			{
				if (p_oRs.get_Collect("ELM_INSERTED")!=System.DBNull.Value && !m_hashVar.ContainsKey(p_oRs.get_Collect("ELM_INSERTED").ToString()))
				{
					if (string.Compare(p_oRs.get_Collect("ELM_INSERTED_NAT").ToString(),"datetime") == 0)
					{
						p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
					}
					else
					{
						if (p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains("(") && p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains(")"))
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
						}
						else
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT") + "(" + p_oRs.get_Collect("ELM_INSERTED_LNG") + ")");
						}
					}
					m_hashVar.Add(p_oRs.get_Collect("ELM_INSERTED").ToString() ,"@"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED").ToString());
				}
				p_oRs.MoveNext();
			}
			// The variable is set to INSERT here too, so pasted expressions behave as they do in
			// an insert trigger.
			p_oStreamWriter.WriteLine("DECLARE @UP_VAR_TRIGGER_TYPE VARCHAR(10)");
			p_oStreamWriter.WriteLine("SET @UP_VAR_TRIGGER_TYPE = 'INSERT'");
				
			//on crée la liste SELECT et FETCH
			IDictionaryEnumerator myEnumerator=null;
			String l_strFetch="";
			String l_strSelect="";
			myEnumerator=m_hashVar.GetEnumerator();
			while (myEnumerator.MoveNext())
			{
				if (string.IsNullOrEmpty(l_strSelect))
				{
					l_strSelect = "New."+ myEnumerator.Key;
				}
				else
				{
					l_strSelect = "New."+ myEnumerator.Key + ","+ l_strSelect;
				}
				if (string.IsNullOrEmpty(l_strFetch))
				{
					l_strFetch = myEnumerator.Value.ToString() ;
				}			
				else
				{
					l_strFetch = myEnumerator.Value.ToString() + ","+ l_strFetch ;
				}
			}
			p_oRs.MoveLast();
			// Selects from the table p_strTabName under the alias New, so every existing row is
			// migrated, filtered only by the WINSERTED of the last row.
			p_oStreamWriter.WriteLine("DECLARE curTi"+ p_strTabName +" CURSOR LOCAL FOR SELECT "+ l_strSelect +" FROM "+ p_strTabName +" New"+ (p_oRs.get_Collect("WINSERTED") != System.DBNull.Value && p_oRs.get_Collect("WINSERTED").ToString().Contains(p_strTabName +".") ? " WHERE " +  p_oRs.get_Collect("WINSERTED").ToString().Replace(p_strTabName,"New") : ""));

			p_oRs.MoveFirst();

			p_oStreamWriter.WriteLine("OPEN curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine("WHILE (@@FETCH_STATUS = 0)");
			p_oStreamWriter.WriteLine(" BEGIN");

			String l_strTableName="";
			String l_strInsertField="";
			String l_strInsertValue="";
			int l_intRecordsetCount = (int)p_oRs.RecordCount;
			int l_intLoop=0;
			string l_strInsForm="";
			bool l_bolFirst=true;
			string l_strRandom="";
			while (!p_oRs.EOF)
			{
				// The previous group's INSERT and the END TRY of its block are written before the
				// new group's BEGIN TRY below; in the other order, the TRY blocks would nest.
				if (!string.IsNullOrEmpty(l_strTableName) && string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0)
				{
					p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
					p_oStreamWriter.WriteLine("END TRY");
					p_oStreamWriter.WriteLine("BEGIN CATCH");
					p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
					// The CATCH logs the message with GETDATE() and does not raise it again. A
					// failing row therefore never reaches the procedure's outer CATCH, and the
					// loop moves on.
					p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
					p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
					p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
					p_oStreamWriter.WriteLine("END CATCH");
					l_strInsertField="";
					l_strInsertValue="";
				}

				// the RESTRICT rules write their check at once: the group's TRY begins first, so a value too long is logged with its row
				if (string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0 && p_oRs.get_Collect("FORMULITE") == System.DBNull.Value)
				{
					p_oStreamWriter.WriteLine("BEGIN TRY");
				}
				l_strTableName = p_oRs.get_Collect("NAME").ToString();

				if (p_oRs.get_Collect("FORMULITE") == System.DBNull.Value)
				{
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SPLIT("))
						{
							RuleSplit(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"RESTRICT") == 0)
						{
							RuleRestrict(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar, ref p_oStreamWriter);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					// The last row's group gets its INSERT here, which also closes the TRY opened
					// at the group's first row.
					if (l_intLoop == l_intRecordsetCount -1)
					{
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						p_oStreamWriter.WriteLine("END TRY");
						p_oStreamWriter.WriteLine("BEGIN CATCH");
						p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
						p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
						p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
						p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
						p_oStreamWriter.WriteLine("END CATCH");
						l_strInsertField="";
						l_strInsertValue="";
					}
				}
				else
				{
					// FORMULITE rows open no TRY at the start of their group; the nested INSERT
					// gets its own TRY below.
					if (l_bolFirst)
					{
						l_bolFirst=false;
						String[] arrFormTableVar = p_oRs.get_Collect("FORMULITE").ToString().Substring(0,p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")).Split(',');
						Random rnd = new Random();
						l_strRandom=rnd.Next(rnd.GetHashCode() & int.MaxValue).ToString();

						for (int x=0;x<arrFormTableVar.Length;x++)
						{
							//on crée la liste DECLARE , SELECT et FETCH
							p_oStreamWriter.WriteLine("DECLARE @"+ arrFormTableVar[x].Replace(".","_"));
							if (string.IsNullOrEmpty(l_strInsForm))
							{
								l_strInsForm = "@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}			
							else
							{
								l_strInsForm = l_strInsForm + ",@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}
						}
						//on crée la liste FROM 
						p_oStreamWriter.WriteLine("DECLARE curTi"+ l_strRandom +" CURSOR LOCAL FOR "+ p_oRs.get_Collect("FORMULITE").ToString().Substring(p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")+1));
						p_oStreamWriter.WriteLine("OPEN curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("while (@@FETCH_STATUS = 0)");
						p_oStreamWriter.WriteLine("BEGIN");
					}

					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					if (l_intLoop == l_intRecordsetCount -1)
					{
						// Only the nested INSERT is wrapped, so a failure is logged for each
						// nested row and the nested loop carries on.
						p_oStreamWriter.WriteLine("BEGIN TRY");
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						p_oStreamWriter.WriteLine("END TRY");
						p_oStreamWriter.WriteLine("BEGIN CATCH");
						p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
						p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
						p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
						p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
						p_oStreamWriter.WriteLine("END CATCH");
						l_strInsertField="";
						l_strInsertValue="";
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("END");
						p_oStreamWriter.WriteLine("CLOSE curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ l_strRandom);
						l_bolFirst = true;
						l_strInsForm="";
					}
				}
				l_intLoop+=1;
				p_oRs.MoveNext();
			}

			// Closes the outer loop over the source table's rows.
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine(" END");
			p_oStreamWriter.WriteLine("CLOSE curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ p_strTabName);
		}


		#endregion

		#region procfile


		/// <summary>
		/// Génère l'entete du script
		/// </summary>
		public void ProcHeader(string p_strTabName, string p_strType, ref StreamWriter p_oStreamWriter, string p_strSerial1, string p_strTabAlias)
		{
			// Same as ProcHeaderUpgrade, but for the migration procedure UP_<alias>_MIGR.
			p_oStreamWriter.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_"+ p_strTabAlias + "_MIGR' AND type = 'P')");
			p_oStreamWriter.WriteLine("BEGIN");
			p_oStreamWriter.WriteLine(" DROP PROCEDURE UP_"+ p_strTabAlias + "_MIGR");
			p_oStreamWriter.WriteLine("END");
			p_oStreamWriter.WriteLine("GO");


			p_oStreamWriter.WriteLine("CREATE PROCEDURE UP_"+ p_strTabAlias + "_MIGR");
			p_oStreamWriter.WriteLine("AS ");
			p_oStreamWriter.WriteLine("DECLARE @varError nvarchar(1024)");
			p_oStreamWriter.WriteLine("BEGIN TRY");

			p_oStreamWriter.WriteLine("   SET CONTEXT_INFO "+ p_strSerial1 +";");
		}

		/// <summary>
		/// Genere le code du proc storé de migration
		/// </summary>
		public void ProcBodyMigr(string p_strXPath, ref XPathNavigator p_oNav, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strHolding)
		{
			String l_strWhere=null;
			// Same placeholder copy as the other XPath bodies, used here for a migration
			// procedure.
			l_strWhere = p_oNav.SelectSingleNode(p_strXPath).Value.ToString();
			l_strWhere = l_strWhere.Replace("$UNI_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$SYS_SCHEMA$", p_strSchema);
			l_strWhere = l_strWhere.Replace("$UNI_HOLDING$", p_strHolding);
			p_oStreamWriter.WriteLine(l_strWhere);
		}

		/// <summary>
		/// Genere le code du proc storé de migration
		/// </summary>
		public void ProcBodyMigr(string p_strTabName, ref Recordset p_oRs, ref StreamWriter p_oStreamWriter, string p_strSchema, string p_strSchMigrLog)
		{
			// Generates the same code as ProcBodyUpgrade: a cursor over the source table, one
			// INSERT per target group, and errors logged to UP_MIGR_LOG without stopping the loop.
			// Only the procedure around it differs.
			Hashtable m_hashVar = new Hashtable(50);

			while (!p_oRs.EOF)
			{
				if (p_oRs.get_Collect("ELM_INSERTED")!=System.DBNull.Value && !m_hashVar.ContainsKey(p_oRs.get_Collect("ELM_INSERTED").ToString()))
				{
					if (string.Compare(p_oRs.get_Collect("ELM_INSERTED_NAT").ToString(),"datetime") == 0)
					{
						p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
					}
					else
					{
						if (p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains("(") && p_oRs.get_Collect("ELM_INSERTED_NAT").ToString().Contains(")"))
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT"));
						}
						else
						{
							p_oStreamWriter.WriteLine("DECLARE @"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED") + " " + p_oRs.get_Collect("ELM_INSERTED_NAT") + "(" + p_oRs.get_Collect("ELM_INSERTED_LNG") + ")");
						}
					}
					m_hashVar.Add(p_oRs.get_Collect("ELM_INSERTED").ToString() ,"@"+ p_strTabName +"_"+ p_oRs.get_Collect("ELM_INSERTED").ToString());
				}
				p_oRs.MoveNext();
			}
			p_oStreamWriter.WriteLine("DECLARE @UP_VAR_TRIGGER_TYPE VARCHAR(10)");
			p_oStreamWriter.WriteLine("SET @UP_VAR_TRIGGER_TYPE = 'INSERT'");
				
			//on crée la liste SELECT et FETCH
			IDictionaryEnumerator myEnumerator=null;
			String l_strFetch="";
			String l_strSelect="";
			myEnumerator=m_hashVar.GetEnumerator();
			while (myEnumerator.MoveNext())
			{
				if (string.IsNullOrEmpty(l_strSelect))
				{
					l_strSelect = "New."+ myEnumerator.Key;
				}
				else
				{
					l_strSelect = "New."+ myEnumerator.Key + ","+ l_strSelect;
				}
				if (string.IsNullOrEmpty(l_strFetch))
				{
					l_strFetch = myEnumerator.Value.ToString() ;
				}			
				else
				{
					l_strFetch = myEnumerator.Value.ToString() + ","+ l_strFetch ;
				}
			}
			p_oRs.MoveLast();
			p_oStreamWriter.WriteLine("DECLARE curTi"+ p_strTabName +" CURSOR LOCAL FOR SELECT "+ l_strSelect +" FROM "+ p_strTabName +" New"+ (p_oRs.get_Collect("WINSERTED") != System.DBNull.Value && p_oRs.get_Collect("WINSERTED").ToString().Contains(p_strTabName +".") ? " WHERE " +  p_oRs.get_Collect("WINSERTED").ToString().Replace(p_strTabName,"New") : ""));

			p_oRs.MoveFirst();

			p_oStreamWriter.WriteLine("OPEN curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine("WHILE (@@FETCH_STATUS = 0)");
			p_oStreamWriter.WriteLine(" BEGIN");

			String l_strTableName="";
			String l_strInsertField="";
			String l_strInsertValue="";
			int l_intRecordsetCount = (int)p_oRs.RecordCount;
			int l_intLoop=0;
			string l_strInsForm="";
			bool l_bolFirst=true;
			string l_strRandom="";
			while (!p_oRs.EOF)
			{
				// Closes the previous group's TRY/CATCH before the BEGIN TRY of a new group is
				// written.
				if (!string.IsNullOrEmpty(l_strTableName) && string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0)
				{
					p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
					p_oStreamWriter.WriteLine("END TRY");
					p_oStreamWriter.WriteLine("BEGIN CATCH");
					p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
					p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
					p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
					p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
					p_oStreamWriter.WriteLine("END CATCH");
					l_strInsertField="";
					l_strInsertValue="";
				}

				// the RESTRICT rules write their check at once: the group's TRY begins first, so a value too long is logged with its row
				if (string.Compare(l_strTableName,p_oRs.get_Collect("NAME").ToString()) != 0 && p_oRs.get_Collect("FORMULITE") == System.DBNull.Value)
				{
					p_oStreamWriter.WriteLine("BEGIN TRY");
				}
				l_strTableName = p_oRs.get_Collect("NAME").ToString();

				if (p_oRs.get_Collect("FORMULITE") == System.DBNull.Value)
				{
					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SPLIT("))
						{
							RuleSplit(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"RESTRICT") == 0)
						{
							RuleRestrict(ref l_strInsertField, ref l_strInsertValue,ref p_oRs, ref m_hashVar, ref p_oStreamWriter);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					if (l_intLoop == l_intRecordsetCount -1)
					{
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						p_oStreamWriter.WriteLine("END TRY");
						p_oStreamWriter.WriteLine("BEGIN CATCH");
						p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
						p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
						p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
						p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
						p_oStreamWriter.WriteLine("END CATCH");
						l_strInsertField="";
						l_strInsertValue="";
					}
				}
				else
				{
					if (l_bolFirst)
					{
						l_bolFirst=false;
						String[] arrFormTableVar = p_oRs.get_Collect("FORMULITE").ToString().Substring(0,p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")).Split(',');
						Random rnd = new Random();
						l_strRandom=rnd.Next(rnd.GetHashCode() & int.MaxValue).ToString();

						for (int x=0;x<arrFormTableVar.Length;x++)
						{
							//on crée la liste DECLARE , SELECT et FETCH
							p_oStreamWriter.WriteLine("DECLARE @"+ arrFormTableVar[x].Replace(".","_"));
							if (string.IsNullOrEmpty(l_strInsForm))
							{
								l_strInsForm = "@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}			
							else
							{
								l_strInsForm = l_strInsForm + ",@"+ arrFormTableVar[x].Substring(0,arrFormTableVar[x].IndexOf(" ")).Replace(".","_") ;
							}
						}
						//on crée la liste FROM 
						p_oStreamWriter.WriteLine("DECLARE curTi"+ l_strRandom +" CURSOR LOCAL FOR "+ p_oRs.get_Collect("FORMULITE").ToString().Substring(p_oRs.get_Collect("FORMULITE").ToString().IndexOf(";")+1));
						p_oStreamWriter.WriteLine("OPEN curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("while (@@FETCH_STATUS = 0)");
						p_oStreamWriter.WriteLine("BEGIN");
					}

					if (string.Compare(p_oRs.get_Collect("ELM_TO_INSERT_CANINSERT").ToString(),"1") == 0)
					{
						if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"NO") == 0)
						{
							RuleNo(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("@") )
						{
							if (String.IsNullOrEmpty(l_strInsertField))
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
							}
							else
							{
								l_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  l_strInsertField;
							}
							if (String.IsNullOrEmpty(l_strInsertValue))
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
							}
							else
							{
								l_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  l_strInsertValue;
							}
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CASE"))
						{
							RuleCase(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("CONCAT"))
						{
							RuleConcat(ref l_strInsertField, ref l_strInsertValue,ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("LEFT"))
						{
							RuleLeft(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("SELECT"))
						{
							RuleSelect(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUESTR("))
						{
							RuleValueStr(ref l_strInsertField, ref l_strInsertValue, ref p_oRs);
						}
						else if (p_oRs.get_Collect("ELMRULES").ToString().StartsWith("VALUENUM("))
						{
							RuleValueNum(ref l_strInsertField, ref l_strInsertValue,  ref p_oRs);
						}
						else if (string.Compare(p_oRs.get_Collect("ELMRULES").ToString(),"TRUNC") == 0)
						{
							RuleTrunc(ref l_strInsertField, ref l_strInsertValue, ref p_oRs, ref m_hashVar);
						}
					}
					if (l_intLoop == l_intRecordsetCount -1)
					{
						p_oStreamWriter.WriteLine("BEGIN TRY");
						p_oStreamWriter.WriteLine("INSERT INTO "+ p_strSchema + "." + l_strTableName + "("+ l_strInsertField +") VALUES ("+ l_strInsertValue +")");
						p_oStreamWriter.WriteLine("END TRY");
						p_oStreamWriter.WriteLine("BEGIN CATCH");
						p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
						p_oStreamWriter.WriteLine("BEGIN TRAN LOGERROR");
						p_oStreamWriter.WriteLine(" INSERT INTO "+ p_strSchMigrLog +".UP_MIGR_LOG (DATELOG,TXTLOG) VALUES (GETDATE(),@varError)");
						p_oStreamWriter.WriteLine("COMMIT TRAN LOGERROR");
						p_oStreamWriter.WriteLine("END CATCH");
						l_strInsertField="";
						l_strInsertValue="";
						p_oStreamWriter.WriteLine("FETCH curTi"+ l_strRandom +" INTO "+ l_strInsForm);
						p_oStreamWriter.WriteLine("END");
						p_oStreamWriter.WriteLine("CLOSE curTi"+ l_strRandom);
						p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ l_strRandom);
						l_bolFirst = true;
						l_strInsForm="";
					}
				}
				l_intLoop+=1;
				p_oRs.MoveNext();
			}

			p_oStreamWriter.WriteLine("FETCH curTi"+ p_strTabName +" INTO "+ l_strFetch);
			p_oStreamWriter.WriteLine(" END");
			p_oStreamWriter.WriteLine("CLOSE curTi"+ p_strTabName);
			p_oStreamWriter.WriteLine("DEALLOCATE curTi"+ p_strTabName);
		}

		/// <summary>
		/// Genere le code de fin de la procédure de migration
		/// </summary>
		/// <param name="p_oStreamWriter"></param>
		/// <param name="p_strTabAlias"></param>
		/// <param name="p_strSysGrantUser"></param>
		public void ProcFooter(ref StreamWriter p_oStreamWriter, string p_strTabAlias, string p_strSysGrantUser)
		{
			// Same as ProcFooterUpgrade, for the _MIGR procedure: reset, re-raise, grant to
			// p_strSysGrantUser, then execute at once.
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine("END TRY");
			p_oStreamWriter.WriteLine("BEGIN CATCH");
			p_oStreamWriter.WriteLine(" SET CONTEXT_INFO 0x00000000");
			p_oStreamWriter.WriteLine("	SET @varError = ERROR_MESSAGE()");
			p_oStreamWriter.WriteLine("	RAISERROR(@varError,16,1)");
			p_oStreamWriter.WriteLine("END CATCH");
			p_oStreamWriter.WriteLine("GO");
			p_oStreamWriter.WriteLine("GRANT EXECUTE ON OBJECT::dbo.UP_"+ p_strTabAlias + "_MIGR" +" TO "+ p_strSysGrantUser);
			p_oStreamWriter.WriteLine("GO");
			p_oStreamWriter.WriteLine("EXECUTE UP_"+ p_strTabAlias + "_MIGR");
			p_oStreamWriter.WriteLine("GO");
		}
		#endregion


		#region creation champs

		#region création des lignes
		/// <summary>
		/// Rule NO copies the source column unchanged. The target column is prepended to the field
		/// list and the source variable to the value list, so both lists keep the same order; every
		/// row helper below prepends the same way.
		/// </summary>
		private void RuleNo(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			// ToString on a DBNull source column gives an empty string, so a row with no source
			// column adds nothing.
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				if (String.IsNullOrEmpty(p_strInsertField))
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
				}
				else
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
				}
				if (String.IsNullOrEmpty(p_strInsertValue))
				{
					// The variable comes from the pass-1 table, so CODE gives @CLI_CODE.
					p_strInsertValue =  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() ;
				}
				else
				{
					p_strInsertValue =  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ p_strInsertValue;
				}
			}
		}
		/// <summary>
		/// Rule TRUNC cuts the source value to the target length.
		/// </summary>
		private void RuleTrunc(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				if (String.IsNullOrEmpty(p_strInsertField))
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
				}
				else
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
				}
				if (String.IsNullOrEmpty(p_strInsertValue))
				{
					// Source @CLI_NOM with ELM_TO_INSERT_LNG 30 gives LEFT(@CLI_NOM,30).
					p_strInsertValue =  "LEFT(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+  p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString() +")";
				}
				else
				{
					p_strInsertValue =  "LEFT(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+  p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString() +")," + p_strInsertValue;
				}
			}
		}

		/// <summary>
		/// Rule CASE uses the rule text verbatim as the value expression, so the text must be a
		/// complete T-SQL CASE expression.
		/// </summary>
		private void RuleCase(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}
			if (String.IsNullOrEmpty(p_strInsertValue))
			{
				p_strInsertValue =   p_oRs.get_Collect("ELMRULES").ToString();
			}
			else
			{
				p_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+ p_strInsertValue;
			}
		}

		/// <summary>
		/// Rule LEFT is handled the same way as CASE: the rule text is used verbatim as the value.
		/// </summary>
		private void RuleLeft(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}
			if (String.IsNullOrEmpty(p_strInsertValue))
			{
				p_strInsertValue =   p_oRs.get_Collect("ELMRULES").ToString();
			}
			else
			{
				p_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+ p_strInsertValue;
			}
		}

		/// <summary>
		/// Rule SELECT for inserts wraps the rule text in parentheses so it becomes a scalar
		/// subquery, which SQL Server then requires to return at most one value.
		/// </summary>
		private void RuleSelect(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}
			if (String.IsNullOrEmpty(p_strInsertValue))
			{
				p_strInsertValue =  "("+ p_oRs.get_Collect("ELMRULES").ToString() +")";
			}
			else
			{
				p_strInsertValue =  "("+ p_oRs.get_Collect("ELMRULES").ToString() +")," + p_strInsertValue;
			}
		}

		/// <summary>
		/// Rule VALUESTR( gives a string constant.
		/// </summary>
		private void RuleValueStr(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			// The greedy (.*) takes everything from the first VALUESTR( to the last closing
			// parenthesis. Without a closing parenthesis the match fails, group 1 is empty, and
			// the value becomes ''.
			Regex RegularExprMach = new Regex(@"VALUESTR\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}
			if (String.IsNullOrEmpty(p_strInsertValue))
			{
				// Quotes are doubled and the text is quoted, so VALUESTR(l'an) gives 'l''an'.
				p_strInsertValue ="'"+  match.Groups[1].Value.ToString().Replace("'","''") +"'" ;
			}
			else
			{
				p_strInsertValue ="'"+  match.Groups[1].Value.ToString().Replace("'","''") +"'," + p_strInsertValue;
			}

		}

		/// <summary>
		/// Rule VALUENUM( uses the text inside unquoted, so VALUENUM(12.5) gives 12.5. A failed
		/// match gives an empty value.
		/// </summary>
		private void RuleValueNum(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			Regex RegularExprMach = new Regex(@"VALUENUM\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}
			if (String.IsNullOrEmpty(p_strInsertValue))
			{
				p_strInsertValue =  match.Groups[1].Value.ToString();
			}
			else
			{
				p_strInsertValue =  match.Groups[1].Value.ToString()+"," + p_strInsertValue;
			}

		}

		/// <summary>
		/// Rule SPLIT(start,length) takes a substring of the source value.
		/// </summary>
		private void RuleSplit(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				// Only digits are accepted: SPLIT(1,3) on @CLI_CODE gives
				// SUBSTRING(@CLI_CODE,1,3). With a space or a sign inside, the match fails and
				// both numbers come out empty.
				Regex RegularExprMach = new Regex(@"SPLIT\((\d+),(\d+)\)", RegexOptions.IgnoreCase);
				Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
				if (String.IsNullOrEmpty(p_strInsertField))
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
				}
				else
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
				}
				if (String.IsNullOrEmpty(p_strInsertValue))
				{
					p_strInsertValue =  "SUBSTRING(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ match.Groups[1].Value.ToString() +","+ match.Groups[2].Value.ToString() +")";
				}
				else
				{
					p_strInsertValue =  "SUBSTRING(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ match.Groups[1].Value.ToString() +","+ match.Groups[2].Value.ToString() +")," + p_strInsertValue;
				}
			}
		}

		/// <summary>
		/// Rule RESTRICT copies the source variable like NO, but first writes a check straight to
		/// the stream that raises an error when the value is longer than the target column.
		/// </summary>
		private void RuleRestrict(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs, ref Hashtable p_hashVar, ref StreamWriter p_oStreamWriter)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				// LEN ignores trailing spaces, so padding beyond ELM_TO_INSERT_LNG does not raise
				// the error. For @CLI_NOM and 30 this writes IF LEN(@CLI_NOM) > 30.
				p_oStreamWriter.WriteLine("IF LEN(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +") > "+ p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString());
				p_oStreamWriter.WriteLine("BEGIN");
				// The message names the source column. Severity 16 sends control to the enclosing
				// CATCH, which re-raises the error in a trigger and logs it in the procedures.
				p_oStreamWriter.WriteLine(" RAISERROR('"+ p_oRs.get_Collect("ELM_INSERTED").ToString() +" DATA IS TO LONG',16,1)");
				p_oStreamWriter.WriteLine("END");
				if (String.IsNullOrEmpty(p_strInsertField))
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
				}
				else
				{
					p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
				}
				if (String.IsNullOrEmpty(p_strInsertValue))
				{
					p_strInsertValue =  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString();
				}
				else
				{
					p_strInsertValue =  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ p_strInsertValue;
				}
			}
		}

		/// <summary>
		/// Rule CONCAT uses the rule text as the value, but does not add a target column that is
		/// already at the head of the field list.
		/// </summary>
		private void RuleConcat(ref string p_strInsertField, ref string p_strInsertValue, ref Recordset p_oRs)
		{
			bool l_booNew=true;
			if (String.IsNullOrEmpty(p_strInsertField))
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString();
			}
			else if (string.Compare(p_strInsertField,p_oRs.get_Collect("ELM_TO_INSERT").ToString()) == 0 || p_strInsertField.StartsWith(p_oRs.get_Collect("ELM_TO_INSERT").ToString()+","))
			{
				// Because entries are prepended, the head is the most recent entry. For two CONCAT
				// rows in a row on ADR, the first adds ADR with its expression and the second adds
				// neither field nor value, which keeps both lists the same length.
				l_booNew=false;
			}
			else
			{
				p_strInsertField =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +","+  p_strInsertField;
			}

			if (l_booNew)
			{
				if (String.IsNullOrEmpty(p_strInsertValue))
				{
					p_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString();
				}
				else
				{
					p_strInsertValue =  p_oRs.get_Collect("ELMRULES").ToString() +","+  p_strInsertValue;
				}
			}
		}
		#endregion

		#region création des updates
		private void RuleNo(ref string p_strSqlUpdate, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				if (String.IsNullOrEmpty(p_strSqlUpdate))
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() ;
				}
				else
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString()+  "," +p_strSqlUpdate;
				}
			}
		}

		private void RuleTrunc(ref string p_strSqlUpdate, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				if (String.IsNullOrEmpty(p_strSqlUpdate))
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=LEFT("+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString() +")";
				}
				else
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=LEFT("+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString() +")," +p_strSqlUpdate;
				}
			}
		}

		/// <summary>
		/// Update form of CASE: target=rule text, verbatim.
		/// </summary>
		private void RuleCase(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_oRs.get_Collect("ELMRULES");
			}
			else
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_oRs.get_Collect("ELMRULES") +"," +p_strSqlUpdate;
			}
		}

		/// <summary>
		/// Update form of LEFT, identical to CASE.
		/// </summary>
		private void RuleLeft(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_oRs.get_Collect("ELMRULES");
			}
			else
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_oRs.get_Collect("ELMRULES") +"," +p_strSqlUpdate;
			}
		}
		/// <summary>
		/// Update form of SELECT: target=(rule text). It is separate from the two-argument
		/// RuleSelect, which writes the same target=(text) shape but joins entries with AND for a
		/// WHERE clause.
		/// </summary>
		private void RuleSelectU(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=("+ p_oRs.get_Collect("ELMRULES") +")";
			}
			else
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=("+ p_oRs.get_Collect("ELMRULES") +")," +p_strSqlUpdate;
			}
		}

		/// <summary>
		/// Update form of VALUESTR(: target='text' with quotes doubled, using the same greedy match
		/// as the insert form.
		/// </summary>
		private void RuleValueStrU(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			Regex RegularExprMach = new Regex(@"VALUESTR\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate = p_oRs.get_Collect("ELM_TO_INSERT") +"='"+ match.Groups[1].Value.ToString().Replace("'","''") +"'";
			}
			else
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"='"+ match.Groups[1].Value.ToString().Replace("'","''")  +"'," +p_strSqlUpdate;
			}
		}

		/// <summary>
		/// Update form of VALUENUM(: target=text, unquoted.
		/// </summary>
		private void RuleValueNumU(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			Regex RegularExprMach = new Regex(@"VALUENUM\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ match.Groups[1].Value.ToString();
			}
			else
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ match.Groups[1].Value.ToString()+"," +p_strSqlUpdate;
			}
		}

		private void RuleSplit(ref string p_strSqlUpdate, ref Recordset p_oRs, ref Hashtable p_hashVar)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				Regex RegularExprMach = new Regex(@"SPLIT\((\d+),(\d+)\)", RegexOptions.IgnoreCase);
				Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
				if (String.IsNullOrEmpty(p_strSqlUpdate))
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=SUBSTRING("+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ match.Groups[1].Value.ToString() +","+ match.Groups[2].Value.ToString() +")";
				}
				else
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"=SUBSTRING("+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +","+ match.Groups[1].Value.ToString() +","+ match.Groups[2].Value.ToString() +")," +p_strSqlUpdate;
				}
			}
		}

		private void RuleRestrict(ref string p_strSqlUpdate, ref Recordset p_oRs, ref Hashtable p_hashVar, ref StreamWriter p_oStreamWriter)
		{
			if (!String.IsNullOrEmpty((p_oRs.get_Collect("ELM_INSERTED")).ToString()))
			{
				p_oStreamWriter.WriteLine("IF LEN(" + p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() +") > "+ p_oRs.get_Collect("ELM_TO_INSERT_LNG").ToString());
				p_oStreamWriter.WriteLine("BEGIN");
				p_oStreamWriter.WriteLine(" RAISERROR('"+ p_oRs.get_Collect("ELM_INSERTED").ToString() +" DATA IS TO LONG',16,1)");
				p_oStreamWriter.WriteLine("END");
				if (String.IsNullOrEmpty(p_strSqlUpdate))
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+  p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString() ;
				}
				else
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_hashVar[p_oRs.get_Collect("ELM_INSERTED").ToString()].ToString()+  "," +p_strSqlUpdate;
				}
			}
		}

		/// <summary>
		/// Update form of CONCAT: skips an entry only when the exact target=expression is already
		/// somewhere in the list.
		/// </summary>
		private void RuleConcat(ref string p_strSqlUpdate, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strSqlUpdate))
			{
				p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"=" +  p_oRs.get_Collect("ELMRULES").ToString();
			}
			else
			{
				// Commas around the list let the test match whole entries. With A=x,B=y, a new B=y
				// is found as ,B=y, and skipped, while B=z is added.
				if (!("," + p_strSqlUpdate + ",").Contains("," + p_oRs.get_Collect("ELM_TO_INSERT").ToString() +"="+ p_oRs.get_Collect("ELMRULES") +",") )
				{
					p_strSqlUpdate =  p_oRs.get_Collect("ELM_TO_INSERT") +"="+ p_oRs.get_Collect("ELMRULES") +"," +p_strSqlUpdate;
				}
			}
		}
		#endregion

		#region création des conditions
		/// <summary>
		/// WHERE form of VALUESTR(: target = 'text' with quotes doubled, joined to earlier
		/// conditions with AND, newest first.
		/// </summary>
		private void RuleValueStr(ref string p_strWhere, ref Recordset p_oRs)
		{
			Regex RegularExprMach = new Regex(@"VALUESTR\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strWhere))
			{
				p_strWhere = p_oRs.get_Collect("ELM_TO_INSERT") +" = '"+ match.Groups[1].Value.ToString().Replace("'","''")  +"'";
			}
			else
			{
				p_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = '"+ match.Groups[1].Value.ToString().Replace("'","''") +"' AND "+p_strWhere;
			}
		}

		/// <summary>
		/// WHERE form of VALUENUM(: target = text, unquoted, joined with AND.
		/// </summary>
		private void RuleValueNum(ref string p_strWhere, ref Recordset p_oRs)
		{
			Regex RegularExprMach = new Regex(@"VALUENUM\((.*)\)", RegexOptions.IgnoreCase);
			Match match = RegularExprMach.Match(p_oRs.get_Collect("ELMRULES").ToString());
			if (String.IsNullOrEmpty(p_strWhere))
			{
				p_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+ match.Groups[1].Value.ToString();
			}
			else
			{
				p_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +" = "+ match.Groups[1].Value.ToString()+" AND " +p_strWhere;
			}
		}

		/// <summary>
		/// WHERE form of SELECT: target=(subquery), joined with AND. The delete and update bodies
		/// use it.
		/// </summary>
		private void RuleSelect(ref string p_strWhere, ref Recordset p_oRs)
		{
			if (String.IsNullOrEmpty(p_strWhere))
			{
				p_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +"=("+ p_oRs.get_Collect("ELMRULES") +")";
			}
			else
			{
				p_strWhere =  p_oRs.get_Collect("ELM_TO_INSERT") +"=("+ p_oRs.get_Collect("ELMRULES") +") AND " +p_strWhere;
			}
		}
		#endregion

		#endregion
	}
}
