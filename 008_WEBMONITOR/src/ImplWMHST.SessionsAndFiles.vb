Imports System.Collections
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ADODB
Imports System.Runtime.InteropServices

Partial Public Class ImplWMHST
	Inherits BASE

	''' <summary>
	''' Returns one XML string made of a &lt;lstfield&gt; header, the pagination markup and a
	''' &lt;lsthst&gt; block of session rows. The count query and the page query are built from the
	''' same derived table and the same WHERE conditions, so the total used for paging covers
	''' exactly the rows that can be listed. Any exception, including a non-numeric
	''' p_strContratSens, is reported through RaiseComException with code [26000].
	''' </summary>
	Public Function ImplLstSession(ByVal p_strContratSens As String, _
                 ByVal p_strFieldId As String, _
                 ByVal p_strCurrentPage As String, _
                 ByVal p_strPageSize As String, _
                 ByVal p_strOrderBy As String) As String

		' Assigned only once the whole XML has been built; until then it holds the empty string.
		Dim l_lstHST_TRF As String
		Dim l_sbHST_TRF As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		' Filled by m_GetField with column name as key and field id as value. The row loop reads
		' it by key to write each col's i attribute, and the sort code reads it by value to turn a
		' field id back into a column name.
		Dim l_htFields As Hashtable = New Hashtable(12)
		Dim l_sbFrom As System.Text.StringBuilder = New System.Text.StringBuilder("", 256)
		Dim l_sbLstFields As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		Dim l_adoConn_FI As New ADODB.Connection
		Dim l_adoCmd_FI As New ADODB.Command
		Dim l_adoRs_FI As ADODB.Recordset = Nothing
		Dim l_sbSession As System.Text.StringBuilder = New System.Text.StringBuilder("", 4096)
		' Service categories used by the derived table when p_strContratSens is anything other
		' than the exact string "0".
		Dim l_strCatService As String = "1,2,3"
		Dim l_intI As Integer
		Dim l_sbLstCount As StringBuilder = New StringBuilder("", 1024)
		Dim l_ieFieldList As IDictionaryEnumerator = Nothing

		l_lstHST_TRF = ""
		Try

			'Récupération de la liste des champs de liste 
			If (String.Compare(p_strContratSens, "0") = 0) Then
				' The test is an exact string comparison, so "00" keeps the categories 1,2,3 even
				' though CInt("00") later gives ACCES = 0.
				l_strCatService = "4,5,6,7,8,9,11,12"
			End If

			InitCommand(l_adoCmd_FI, True)
			l_adoConn_FI.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_adoConn_FI.Open(Dsn_Fi)
			InitConnection(l_adoConn_FI)
			l_adoCmd_FI.ActiveConnection = l_adoConn_FI

			'-------------------------------------------------------------------------------
			'----------- CONSTRUCTION DE LA BALISE "<lstfield"> EN MODE SESSION ------------
			'-------------------------------------------------------------------------------
			l_sbSession.Append("<lstfield filedid=")
			' With no field id, the header reports field 3001 in descending order, and the query
			' is sorted by HST_TRF.DATETIME DESC further down.
			If (String.IsNullOrEmpty(p_strFieldId) = True) Then
				l_sbSession.Append("""3001"" orderby=""desc"">")
			Else
				' p_strOrderBy is echoed into the header exactly as given. The query itself gets
				' DESC only when that value equals "desc" ignoring case, and ASC for any other
				' value.
				l_sbSession.Append("""" & p_strFieldId & """ orderby=""" & p_strOrderBy & """>")
			End If
			' Relied on to fill l_htFields and to put the select list in l_sbLstFields; both are
			' empty before this call, and the select below takes its columns only from
			' l_sbLstFields.
			m_GetField(l_htFields, "SESSION", Nothing, l_sbSession, l_sbLstFields, Nothing)
			l_sbSession.Append("</lstfield>")

			'------------------------------------------------   -----------------------------
			'------------------ CONSTRUCTION DE LA CLAUSE FROM --------------------------
			'------------------------------------------------  ------------------------------
			l_sbFrom.Append(" ( SELECT HST_TRF.HSTID,HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM FROM HST_TRF,SRVC WHERE HST_TRF.VFNAME = {fn rtrim(SRVC.VXNAME)}")
			l_sbFrom.Append(" AND SRVC.CAT_SERVICE in (" & l_strCatService & ")")
			l_sbFrom.Append(" GROUP BY HST_TRF.HSTID,HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VBNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM )")
			l_sbFrom.Append(" LST_JOB ")

			'------------------------------------------------   -----------------------------
			'--------------------- CONSTRUCTION DU DECOMPTE ------------------------------
			'------------------------------------------------  ------------------------------

			If Entity_Name = "$AA$" Then
				' For "$AA$" the WMRIGHTENTITY table is left out, and so are the rights conditions
				' added below.
				l_sbLstCount.Append(" select count(*) AS NUMELMNT from ")
			Else
				l_sbLstCount.Append(" select count(*) AS NUMELMNT from WMRIGHTENTITY,")
			End If

			l_sbLstCount.Append(l_sbFrom.ToString)
			' Left outer join, so sessions with no COMRELANCE row are still counted and listed.
			l_sbLstCount.Append(",HST_TRF")
			l_sbLstCount.Append(" LEFT OUTER JOIN COMRELANCE ON COMRELANCE.HSTID = HST_TRF.HSTID")
			' "1=1" lets every later condition start with AND, whichever branch added it.
			l_sbLstCount.Append(" WHERE 1=1")

			If Entity_Name <> "$AA$" Then
				' Each HST_TRF name is cast to CHAR(8) before it is compared with WMRIGHTENTITY,
				' so the comparison is made on that fixed-width form.
				l_sbLstCount.Append(" And WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME As Char(8))")
				l_sbLstCount.Append(" And WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME As Char(8))")
				l_sbLstCount.Append(" And WMRIGHTENTITY.VCNAME = CAST(HST_TRF.VCNAME As Char(8))")
				l_sbLstCount.Append(" And WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
				l_sbLstCount.Append(" And WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
				l_sbLstCount.Append(" AND WMRIGHTENTITY.WMREID in ")
				' m_AddCloison has to append the parenthesised WMREID list that completes the "in"
				' just written.
				m_AddCloison(l_sbLstCount)
			End If

			l_sbLstCount.Append(" AND HST_TRF.MODETRF = 0 AND HST_TRF.ACCES =  ")
			' CInt throws on non-numeric text, which ends in [26000], so only a number reaches the
			' SQL; it rounds fractions, so "1.6" becomes 2.
			l_sbLstCount.Append(CInt(p_strContratSens))
			' Joins every HST_TRF row to its LST_JOB entry; together with MODETRF = 0 this keeps
			' only jobs in the chosen categories.
			l_sbLstCount.Append(" AND LST_JOB.HSTID = HST_TRF.HSTID ")
			'------------------------------------------------   -----------------------------
			'--------------- CONSTRUCTION DE LA REQUETE SELECT HISTORIQUE SESSION ----------
			'------------------------------------------------  ------------------------------
			If Entity_Name = "$AA$" Then
				l_sbHST_TRF.Append(" select ")
				l_sbHST_TRF.Append(l_sbLstFields.ToString)
				l_sbHST_TRF.Append(" from ")
				l_sbHST_TRF.Append(l_sbFrom.ToString)
				l_sbHST_TRF.Append(",HST_TRF")
			Else
				l_sbHST_TRF.Append(" select ")
				l_sbHST_TRF.Append(l_sbLstFields.ToString)
				l_sbHST_TRF.Append(" from WMRIGHTENTITY,")
				l_sbHST_TRF.Append(l_sbFrom.ToString)
				l_sbHST_TRF.Append(",HST_TRF")
			End If

			l_sbHST_TRF.Append(" LEFT OUTER JOIN COMRELANCE ON COMRELANCE.HSTID = HST_TRF.HSTID")
			l_sbHST_TRF.Append(" WHERE 1=1")
			If Entity_Name <> "$AA$" Then
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.VCNAME = CAST(HST_TRF.VCNAME AS CHAR(8))")
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
				l_sbHST_TRF.Append(" AND WMRIGHTENTITY.WMREID in ")
				m_AddCloison(l_sbHST_TRF)
			End If
			l_sbHST_TRF.Append(" AND HST_TRF.MODETRF = 0 AND HST_TRF.ACCES =  ")
			l_sbHST_TRF.Append(CInt(p_strContratSens))
			l_sbHST_TRF.Append(" AND LST_JOB.HSTID = HST_TRF.HSTID ")

			' Three outcomes: no field id gives the DATETIME default, a field id that matches a
			' value in l_htFields gives an ORDER BY on that column, and an unmatched id gives no
			' ORDER BY clause.
			If (String.IsNullOrEmpty(p_strFieldId) = True) Then
				'TRI PAR DEFAUT
				l_sbHST_TRF.Append(" order by HST_TRF.DATETIME DESC")

				'TRI SUR CHAMP
			Else
				l_ieFieldList = l_htFields.GetEnumerator()
				While (l_ieFieldList.MoveNext())
					' Matches on the field id (the value) and writes the key, which is the column
					' name, after "HST_TRF.".
					If (String.Compare(l_ieFieldList.Value.ToString(), p_strFieldId) = 0) Then
						l_sbHST_TRF.Append(" order by HST_TRF.")
						l_sbHST_TRF.Append(l_ieFieldList.Key.ToString())
						l_sbHST_TRF.Append(" ")
						l_sbHST_TRF.Append(If(String.Compare(p_strOrderBy, "desc", True) = 0, "DESC", "ASC"))
					End If
				End While
			End If

			'BALISE PAGINATION
			l_sbSession.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_sbLstCount.ToString(), l_adoCmd_FI, ""))

			'------------------------------------------------   -----------------------------
			'------ CONSTRUCTION DE LA REQUETE SELECT AVEC LA PART RELATIVE A LA PAGINATION------
			'------------------------------------------------  ------------------------------
			l_adoCmd_FI.CommandText = LimitSql(l_sbHST_TRF.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

			' GetPagination received this same command together with the count query, so the page
			' query's CommandText is set only after that call. LimitSql wraps the select for
			' Dsn_FiType, and any SQLROWNUM column it returns is dropped in the row loop.
			l_adoRs_FI = l_adoCmd_FI.Execute()

			' <lsthst> is written even when there are no rows, giving "<lsthst></lsthst>" (plus
			' <admin/> when the user has that privilege).
			l_sbSession.Append("<lsthst>")

			While (l_adoRs_FI.EOF = False)

				l_sbSession.Append("<row>")

				' Fields are written in recordset order. A column name missing from l_htFields
				' gets i="", because Hashtable returns Nothing for an unknown key.
				For l_intI = 0 To l_adoRs_FI.Fields.Count - 1
					If (String.Compare(l_adoRs_FI.Fields(l_intI).Name, "DATETIME") = 0) Then
						' A null DATETIME still produces a col with empty CDATA, so every row
						' keeps the same columns.
						If (l_adoRs_FI.Fields(l_intI).Value Is DBNull.Value) Then
							l_sbSession.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & "" & "]]></col>")
						Else
							' The value is parsed back from its string form and formatted again;
							' for the fifth of March at 14:07:09, locale 1033 gives "03/05/…
							' 14:07:09" and any other locale gives "05/03/… 14:07:09".
							If (GetThreadLocale = 1033) Then
								l_sbSession.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & System.DateTime.Parse(l_adoRs_FI.Fields(l_intI).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss") & "]]></col>")
							Else
								l_sbSession.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & System.DateTime.Parse(l_adoRs_FI.Fields(l_intI).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss") & "]]></col>")
							End If
						End If
					ElseIf (String.Compare(l_adoRs_FI.Fields(l_intI).Name, "ASKDATE") = 0) Then
						' ASKDATE never becomes a col: a non-null value only adds an empty
						' <relance/> marker to the row.
						If (l_adoRs_FI.Fields(l_intI).Value IsNot DBNull.Value) Then
							l_sbSession.Append("<relance/>")
						End If
					ElseIf (String.Compare(l_adoRs_FI.Fields(l_intI).Name, "SQLROWNUM") = 0) Then

					Else
						' A DBNull value turns into an empty string through ToString, so null
						' columns are written as empty CDATA.
						l_sbSession.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & l_adoRs_FI.Fields(l_intI).Value.ToString & "]]></col>")
					End If
				Next

				l_sbSession.Append("</row>")
				l_adoRs_FI.MoveNext()

			End While

			' <admin/> is written inside <lsthst>, after the last row.
			If (Administrating_Privilege = True) Then
				l_sbSession.Append("<admin/>")
			End If

			l_sbSession.Append("</lsthst>")
			' No transaction was opened here, so the recordset and the connection are simply
			' closed.
			l_adoRs_FI.Close()
			l_adoRs_FI = Nothing
			l_adoCmd_FI = Nothing
			l_adoConn_FI.Close()
			l_adoConn_FI = Nothing
			l_lstHST_TRF = l_sbSession.ToString()

		Catch e As Exception

			'Libération des objets
			FreeDbContext(l_adoRs_FI, l_adoCmd_FI, l_adoConn_FI, 0)

			' WriteStackTrace is instance state shared by every method that reports errors, so
			' only the first failure seen by this object carries the stack trace in an XML
			' comment; later failures carry the message alone.
			If (Me.WriteStackTrace = False) Then
				Me.WriteStackTrace = True
				RaiseComException("[26000]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[26000]" & e.Message)
			End If

		Finally
			' Runs on success and on failure alike.
			l_sbHST_TRF = Nothing
			l_sbFrom = Nothing
			l_sbSession = Nothing
			l_ieFieldList = Nothing
			l_htFields = Nothing

		End Try

		Return l_lstHST_TRF

	End Function

	''' <summary>
	''' Returns the &lt;lstfield&gt; header, the pagination markup and a &lt;lstfile&gt; block for
	''' one contract mode and direction. p_strSqlWhere is pasted after the SENS condition in both
	''' the count query and the select, so it must be empty or begin with a connector such as "
	''' AND". Errors are reported as [26002].
	''' </summary>
	Public Function ImplLstFile(ByVal p_strSqlWhere As String, _
				 ByVal p_strCurrentPage As String, _
				 ByVal p_strPageSize As String, _
				 ByVal p_strContratSens As String, _
				 ByVal p_strContratMode As String, _
				 ByVal p_strFieldId As String, _
				 ByVal p_strOrderBy As String, _
				 ByVal p_iFilterId As Integer, _
				 ByVal p_iModelId As Integer) As String

		Dim l_lstWM_File As String

		Dim l_sbFile As System.Text.StringBuilder = New System.Text.StringBuilder("", 4096)
		Dim l_htFields As Hashtable = New Hashtable(12)
		Dim l_sbLstCountFile As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		Dim l_sbLstFields As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		Dim l_sbFileTable As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		Dim l_adoConn_FI As New ADODB.Connection
		Dim l_adoCmd_FI As New ADODB.Command
		Dim l_adoRs_FI As ADODB.Recordset = Nothing
		Dim l_htAlias As New Hashtable(12)
		Dim l_ieFieldList As IDictionaryEnumerator = Nothing
		Dim l_sbTmp As System.Text.StringBuilder = New System.Text.StringBuilder("", 512)
		' Every condition and column below is qualified with "WMFILE.", so switching the source
		' table only has to change this string.
		Dim l_strWM_File As String = "WMFILE"
		Dim l_intI As Integer

		Dim l_strCodeAfstatus As String

		If (String.Compare(p_strContratMode, "0") = 0 AndAlso String.Compare(p_strContratSens, "0") = 0) Then
			' Mode "0" with direction "0" reads WMFILEDE under the alias WMFILE, so all the
			' WMFILE-qualified names still resolve.
			l_strWM_File = "WMFILEDE WMFILE"
		End If


		l_lstWM_File = ""

		Try

			InitCommand(l_adoCmd_FI, True)
			l_adoConn_FI.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_adoConn_FI.Open(Dsn_Fi)
			InitConnection(l_adoConn_FI)
			l_adoCmd_FI.ActiveConnection = l_adoConn_FI

			'------------------------------------------------   -----------------------------
			'----- CONSTRUCTION DU DECOMPTE DE LA LISTE DES FICHIERS PAR REQUETE D'AIDE ------
			'------------------------------------------------  ------------------------------
			If p_iFilterId > 0 Then
				' The saved filter's conditions are added to p_strSqlWhere before either query is
				' built, so the count and the listed rows are both filtered.
				FormatRequest(l_adoCmd_FI, p_iFilterId, l_sbTmp)
				p_strSqlWhere &= l_sbTmp.ToString()
			End If

			' Same table choice, same rights check and same p_strSqlWhere as the select below, so
			' the page count matches the rows listed.
			If Entity_Name = "$AA$" Then
				l_sbLstCountFile.Append(" select count(*) AS NUMELMNT from ")
				l_sbLstCountFile.Append(l_strWM_File)
				l_sbLstCountFile.Append(" WHERE")
				l_sbLstCountFile.Append(" WMFILE.CONTRACTMODE = ")
				l_sbLstCountFile.Append(CInt(p_strContratMode))
				l_sbLstCountFile.Append(" AND WMFILE.SENS = ")
				l_sbLstCountFile.Append(CInt(p_strContratSens))
				l_sbLstCountFile.Append(p_strSqlWhere)

			Else
				l_sbLstCountFile.Append(" select count(*) AS NUMELMNT from ")
				l_sbLstCountFile.Append(l_strWM_File)
				l_sbLstCountFile.Append(" ,WMRIGHTENTITY WHERE")
				'Controle des droits
				l_sbLstCountFile.Append(" WMRIGHTENTITY.VPNAME = WMFILE.VPNAME")
				l_sbLstCountFile.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
				l_sbLstCountFile.Append(" AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME")
				l_sbLstCountFile.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
				l_sbLstCountFile.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
				l_sbLstCountFile.Append(" AND WMRIGHTENTITY.WMREID in ")
				m_AddCloison(l_sbLstCountFile)

				l_sbLstCountFile.Append(" AND WMFILE.CONTRACTMODE = ")
				l_sbLstCountFile.Append(CInt(p_strContratMode))
				l_sbLstCountFile.Append(" AND WMFILE.SENS = ")
				l_sbLstCountFile.Append(CInt(p_strContratSens))
				l_sbLstCountFile.Append(p_strSqlWhere)

			End If

			'------------------------------------------------   -----------------------------
			'----- CONSTRUCTION DE LA BALISE "<lstfield" DE LA LISTE DES FICHIERS ------
			'------------------------------------------------  ------------------------------

			If String.IsNullOrEmpty(p_strFieldId) Then
				' With no field id, the header reports 2000 for direction "0" and 2001 otherwise,
				' while the query is sorted by REFTFI DESC in both cases.
				If String.Compare(p_strContratSens, "0") = 0 Then
					l_sbFile.Append("<lstfield filedid=""2000"" orderby=""desc"">")
				Else
					l_sbFile.Append("<lstfield filedid=""2001"" orderby=""desc"">")
				End If
			Else
				l_sbFile.Append("<lstfield ")
				l_sbFile.Append("filedid=""" & p_strFieldId & """ orderby=""" & p_strOrderBy & """>")
			End If

			' Same role as in the session list, but for the "FILE" list of model p_iModelId, using
			' the open command.
			m_GetField(l_htFields, "FILE", p_iModelId.ToString(), _
						   l_sbFile, l_sbLstFields, l_adoCmd_FI)

			l_sbFile.Append("</lstfield>")

			'------------------------------------------------   -----------------------------
			'------ CONSTRUCTION DE LA REQUETE SELECT DES FICHIERS transcos OU transcom  ----
			'------------------------------------------------  ------------------------------
			If String.Compare(p_strContratSens, "0") = 0 Then

				' Needed columns the user did not choose are still selected. They are stored with
				' a "BIS" id, so their col elements carry ids such as "2000BIS" rather than the
				' displayed field id.
				If Not l_htFields.ContainsValue("2000") Then
					l_sbLstFields.Append(",WMFILE.REFTFI")
					l_htFields.Add("REFTFI", "2000BIS")
				End If
				If Not l_htFields.ContainsValue("2008") Then
					l_sbLstFields.Append(",WMFILE.CORRID")
					l_htFields.Add("CORRID", "2008BIS")
				End If

			End If

			' IDFIC is added for every direction whenever field 2001 is not among the chosen
			' fields.
			If Not l_htFields.ContainsValue("2001") Then
				l_sbLstFields.Append(",WMFILE.IDFIC")
				l_htFields.Add("IDFIC", "2001BIS")
			End If

			' Field 2013 needs STATUS. It is added as 2010BIS only when field 2010 is not already
			' selected.
			If ((l_htFields.ContainsValue("2013")) AndAlso _
			(Not l_htFields.ContainsValue("2010"))) Then
				l_sbLstFields.Append(",WMFILE.STATUS")
				l_htFields.Add("STATUS", "2010BIS")
			End If

			' The AMOUNT branch of the row loop reads DEVREF by name. Field 2014 therefore brings
			' DEVREF in as 2015, and STATUS as well unless 2010 or 2010BIS is already present.
			If (l_htFields.ContainsValue("2014")) Then
				l_sbLstFields.Append(",WMFILE.DEVREF")
				l_htFields.Add("DEVREF", "2015")

				If ((Not l_htFields.ContainsValue("2010")) And _
							(Not l_htFields.ContainsValue("2010BIS"))) Then
					l_sbLstFields.Append(",WMFILE.STATUS")
					l_htFields.Add("STATUS", "2010BIS")
				End If
			End If

			If Entity_Name = "$AA$" Then
				' AFSTATUS is always the first column. It is 0 when no AFLISTANOVIR row with one
				' of the five listed statuses matches the file by IDFIC or REFTFI.
				l_sbFileTable.Append(" select CASE WHEN AFLISTANOVIR.STATUS IS NULL THEN 0 ELSE AFLISTANOVIR.STATUS END AS AFSTATUS,")
				l_sbFileTable.Append(l_sbLstFields.ToString)
				l_sbFileTable.Append(" from ")
				l_sbFileTable.Append(l_strWM_File)
				l_sbFileTable.Append(" LEFT OUTER JOIN AFLISTANOVIR ON (WMFILE.IDFIC = AFLISTANOVIR.ID_FIC OR WMFILE.REFTFI = AFLISTANOVIR.REF_TFI) AND AFLISTANOVIR.STATUS IN (10012,10013,10014,10015,10016) WHERE ")
				l_sbFileTable.Append(" WMFILE.CONTRACTMODE = ")
				l_sbFileTable.Append(CInt(p_strContratMode))
				l_sbFileTable.Append(" And WMFILE.SENS = ")
				l_sbFileTable.Append(CInt(p_strContratSens))
				l_sbFileTable.Append(p_strSqlWhere)

			Else
				l_sbFileTable.Append(" Select Case When AFLISTANOVIR.STATUS Is NULL Then 0 Else AFLISTANOVIR.STATUS End As AFSTATUS,")
				l_sbFileTable.Append(l_sbLstFields.ToString)
				l_sbFileTable.Append(" from WMRIGHTENTITY,")
				l_sbFileTable.Append(l_strWM_File)
				l_sbFileTable.Append(" LEFT OUTER JOIN AFLISTANOVIR ON (WMFILE.IDFIC = AFLISTANOVIR.ID_FIC OR WMFILE.REFTFI = AFLISTANOVIR.REF_TFI) AND AFLISTANOVIR.STATUS IN (10012,10013,10014,10015,10016) WHERE ")
				l_sbFileTable.Append(" WMRIGHTENTITY.VPNAME = WMFILE.VPNAME")
				l_sbFileTable.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
				l_sbFileTable.Append(" AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME")
				l_sbFileTable.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
				l_sbFileTable.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
				l_sbFileTable.Append(" AND WMRIGHTENTITY.WMREID in ")
				m_AddCloison(l_sbFileTable)

				l_sbFileTable.Append(" AND WMFILE.CONTRACTMODE = ")
				l_sbFileTable.Append(CInt(p_strContratMode))
				l_sbFileTable.Append(" AND WMFILE.SENS = ")
				l_sbFileTable.Append(CInt(p_strContratSens))
				l_sbFileTable.Append(p_strSqlWhere)

			End If

			' An empty field id or one unknown to l_htFields sorts by REFTFI DESC. A known id,
			' including a "BIS" one, sorts by "WMFILE." followed by its column.
			If String.IsNullOrEmpty(p_strFieldId) Then
				' TRI SUR REFTFI PAR DEFAUT
				l_sbFileTable.Append(" order by REFTFI DESC")

			ElseIf l_htFields.ContainsValue(p_strFieldId) Then
				' TRI SUR LES CHAMPS THEORIQUES ET NON THEORIQUES
				l_ieFieldList = l_htFields.GetEnumerator()
				While l_ieFieldList.MoveNext()
					If String.Compare(l_ieFieldList.Value.ToString(), p_strFieldId) = 0 Then
						l_sbFileTable.Append(" order by WMFILE.")
						l_sbFileTable.Append(l_ieFieldList.Key.ToString())
						l_sbFileTable.Append(" ")
						l_sbFileTable.Append(If(String.Compare(p_strOrderBy, "desc", True) = 0, "DESC", "ASC"))
					End If
				End While

			Else
				' TRI SUR REFTFI PAR DEFAUT
				l_sbFileTable.Append(" order by REFTFI DESC")
			End If

			'------------------------------------------------   -----------------------------
			'---------------------- CONSTRUCTION DE LA PAGINATION ------------------------
			'------------------------------------------------  ------------------------------

			' BALISE PAGINATION

			l_sbFile.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_sbLstCountFile.ToString(), l_adoCmd_FI, ""))

			'------------------------------------------------   -----------------------------
			'------ CONSTRUCTION DE LA REQUETE SELECT AVEC LA PART RELATIVE A LA PAGINATION------
			'------------------------------------------------  ------------------------------
			l_adoCmd_FI.CommandText = LimitSql(l_sbFileTable.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

			' The query text already lives in CommandText, so the builder can be emptied before
			' the query runs.
			l_sbFileTable.Remove(0, l_sbFileTable.Length)

			l_adoRs_FI = l_adoCmd_FI.Execute()

			' With no rows, no <lstfile> element is written at all, only the header and the
			' pagination.
			If l_adoRs_FI.EOF = False Then

				l_sbFile.Append("<lstfile>")

				While (l_adoRs_FI.EOF = False)

					l_sbFile.Append("<row>")

					For l_intI = 0 To l_adoRs_FI.Fields.Count - 1

						' AMOUNT is rounded to three decimals and formatted with the row's DEVREF
						' currency; 12.34567 becomes 12.346 before FormatISOAmount. A null amount
						' gives an empty col.
						If String.Compare(l_adoRs_FI.Fields(l_intI).Name, "AMOUNT") = 0 Then
							If l_adoRs_FI.Fields("AMOUNT").Value IsNot DBNull.Value Then
								l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[")

								l_sbFile.Append(FormatISOAmount(l_adoRs_FI.Fields("DEVREF").Value.ToString, _
								 Math.Round(AmountToDbl(l_adoRs_FI.Fields(l_intI).Value.ToString), 3)))
								l_sbFile.Append("]]></col>")
							Else
								l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & "" & "]]></col>")
							End If

						ElseIf String.Compare(l_adoRs_FI.Fields(l_intI).Name, "AFSTATUS") = 0 Then
							' AFSTATUS is written under the fixed id "100ANOCOM" and does not go
							' through l_htFields.
							l_strCodeAfstatus = l_adoRs_FI.Fields(l_intI).Value.ToString
							l_sbFile.Append("<col i=""100ANOCOM""><![CDATA[" & l_strCodeAfstatus & "]]></col>")

						ElseIf String.Compare(l_adoRs_FI.Fields(l_intI).Name, "STATUS_DATE") = 0 Then
							' SI STATUS_DATE EST NULLE LA BALISE EST VIDE
							If l_adoRs_FI.Fields(l_intI).Value Is DBNull.Value Then
								l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & "" & "]]></col>")

							Else
								If (GetThreadLocale = 1033) Then
									l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & System.DateTime.Parse(l_adoRs_FI.Fields(l_intI).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss") & "]]></col>")
								Else
									l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & System.DateTime.Parse(l_adoRs_FI.Fields(l_intI).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss") & "]]></col>")
								End If
							End If

						ElseIf String.Compare(l_adoRs_FI.Fields(l_intI).Name, "DATEEXEC") = 0 Then
							'conversion date julienne -> calendaire
							If l_adoRs_FI.Fields(l_intI).Value Is DBNull.Value Then
								l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & "" & "]]></col>")
							Else
								l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[")
								' DATEEXEC holds an integer day number that GetDateFromJulian
								' turns into a calendar date; a non-integer value makes CInt throw
								' and ends in [26002].
								l_sbFile.Append(GetDateFromJulian(CInt(l_adoRs_FI.Fields(l_intI).Value)))
								l_sbFile.Append("]]></col>")
							End If

						ElseIf String.Compare(l_adoRs_FI.Fields(l_intI).Name, "SQLROWNUM") = 0 Then

						Else
							' AJOUT DE LA BALISE
							l_sbFile.Append("<col i=""" & l_htFields.Item(l_adoRs_FI.Fields(l_intI).Name) & """><![CDATA[" & l_adoRs_FI.Fields(l_intI).Value.ToString & "]]></col>")
						End If

					Next

					l_sbFile.Append("</row>")
					l_adoRs_FI.MoveNext()

				End While

				l_sbFile.Append("</lstfile>")

			End If

			' Reached only when the query ran, so the recordset exists whether or not it had rows.
			l_adoRs_FI.Close()
			l_adoRs_FI = Nothing
			l_adoCmd_FI = Nothing
			l_adoConn_FI.Close()
			l_adoConn_FI = Nothing
			l_lstWM_File = l_sbFile.ToString()

		Catch e As Exception

			'Libération des objets
			FreeDbContext(l_adoRs_FI, l_adoCmd_FI, l_adoConn_FI, 0)

			' Shares the WriteStackTrace flag with the other methods, as in the session list.
			If (Me.WriteStackTrace = False) Then
				Me.WriteStackTrace = True
				RaiseComException("[26002]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[26002]" & e.Message)
			End If

		Finally
			l_sbLstCountFile = Nothing
			l_sbFileTable = Nothing
			l_htFields = Nothing
			l_sbLstFields = Nothing
			l_ieFieldList = Nothing
			l_sbTmp = Nothing

		End Try

		Return l_lstWM_File

	End Function

	'---------------------------------------------------------
	'   FONCTION:		ImplConvertDateToJulian
	'   DESCRIPTION:	Convertie une date gregorienne en date julienne
	'   PARAMETRE :		[in] p_oDate  Date calendaire
	'   RETOUR :		Date Julienne
	' --------------------------------------------------------

	Public Function ImplConvertDateToJulian(ByVal p_oDate As String) As Integer

		' Day number returned for 1970-01-01; each day after it adds one.
		Dim l_iRefJulian As Integer = 2440588
		Dim l_oTmpDate As DateTime = Nothing
		Dim l_oRefDate As DateTime = Nothing
		Dim l_tabTmp As String()

		Try

			' Only year, month and day are set, so the reference is midnight and whole-day
			' differences come out exact.
			l_oRefDate = New DateTime(1970, 1, 1)

			' The input must have exactly the date parts separated by "/". "02/01/1970 10:00"
			' leaves "1970 10:00" as the year, CInt throws and the result is [26018]; fewer than
			' three parts throws as well.
			l_tabTmp = p_oDate.Split(New Char() {"/"c})

			' Locale 1033 reads month/day/year and any other locale reads day/month/year, matching
			' the formats the list methods write.
			If GetThreadLocale = 1033 Then
				l_oTmpDate = New DateTime(CInt(l_tabTmp(2)), CInt(l_tabTmp(0)), CInt(l_tabTmp(1)))
			Else
				' For "02/01/1970" outside 1033 this gives 2 January 1970; under 1033 the same
				' string gives 1 February 1970.
				l_oTmpDate = New DateTime(CInt(l_tabTmp(2)), CInt(l_tabTmp(1)), CInt(l_tabTmp(0)))
			End If

			' Dates before 1970 give a negative Days value.
			Dim l_tsDiffDay As TimeSpan = l_oTmpDate - l_oRefDate

			' 2 January 1970 is 1 day after the reference and gives 2440589; 1 February 1970 gives
			' 2440588 + 31 = 2440619.
			Return l_iRefJulian + l_tsDiffDay.Days

		Catch e As Exception
			If WriteStackTrace = False Then
				WriteStackTrace = True
				RaiseComException("[26018]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[26018]" & e.Message)
			End If
		Finally
			l_oTmpDate = Nothing
			l_oRefDate = Nothing
			l_tabTmp = Nothing

		End Try

	End Function

	''' <summary>
	''' Runs on the caller's command, so it replaces that command's CommandText and needs an active
	''' connection. Only the first ARC_FIC row is read. The result is
	''' "&lt;infosign&gt;&lt;/infosign&gt;" when no row exists, and an empty &lt;row&gt; when
	''' INFO_COMP is null.
	''' </summary>
	Private Function m_GetInfoSign(ByVal p_strIDFICARCVFS As String, ByRef p_oCmd As Command) As String

		Dim l_lstSIGN As String
		Dim l_sbGetDataForSpecialCols As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
		Dim l_Rs_Pref As Recordset = Nothing
		Dim l_sbInfoSign As StringBuilder = New StringBuilder("", 4096)
		Dim l_SignInfo As Infos_Complement
		Dim l_ClassHandle As GCHandle

		l_lstSIGN = ""

		Try

			l_sbGetDataForSpecialCols.Append("SELECT INFO_COMP FROM ARC_FIC WHERE ARC_FIC.ID_ARC = '")
			' Each apostrophe is doubled inside the quoted literal, so an id of O'B is sent as
			' 'O''B'.
			l_sbGetDataForSpecialCols.Append(Replace(p_strIDFICARCVFS, "'", "''"))
			l_sbGetDataForSpecialCols.Append("'")

			p_oCmd.CommandText = l_sbGetDataForSpecialCols.ToString()
			l_sbGetDataForSpecialCols.Remove(0, l_sbGetDataForSpecialCols.Length)

			l_Rs_Pref = p_oCmd.Execute()
			' DEBUT ARBRE XML DES SIGNATURES

			l_sbInfoSign.Append("<infosign>")

			If l_Rs_Pref.EOF = False Then

				l_sbInfoSign.Append("<row>")

				' The detail elements are written only when INFO_COMP holds bytes; otherwise the
				' row stays empty.
				If Not l_Rs_Pref.Fields("INFO_COMP").Value Is DBNull.Value Then

					' The blob is pinned so the GC cannot move it while its address is read; it
					' has to be at least as long as the Infos_Complement layout.
					l_ClassHandle = GCHandle.Alloc(CType(l_Rs_Pref.Fields("INFO_COMP").Value, Byte()), GCHandleType.Pinned)

					' PtrToStructure copies the bytes into a new Infos_Complement value, so the
					' copy stays valid after the pin is released.
					l_SignInfo = CType(Marshal.PtrToStructure( _
					 l_ClassHandle.AddrOfPinnedObject(), GetType(Infos_Complement)), Infos_Complement)

					l_ClassHandle.Free()

					l_sbInfoSign.Append("<app><![CDATA[" & l_SignInfo.szApp & "]]></app>")
					l_sbInfoSign.Append("<archnum>" & l_SignInfo.dwReference & "</archnum>")
					l_sbInfoSign.Append("<nbsign>" & l_SignInfo.bNbPtr & "</nbsign>")
					l_sbInfoSign.Append("<name1><![CDATA[" & l_SignInfo.szPtr1 & "]]></name1>")
					' Both signature dates are stored as day numbers and go through
					' GetDateFromJulian, like DATEEXEC in the file list.
					l_sbInfoSign.Append("<date1>" & GetDateFromJulian(l_SignInfo.dwSignDate1) & "</date1>")
					l_sbInfoSign.Append("<name2><![CDATA[" & l_SignInfo.szPtr2 & "]]></name2>")
					l_sbInfoSign.Append("<date2>" & GetDateFromJulian(l_SignInfo.dwSignDate2) & "</date2>")

					l_sbInfoSign.Append("<nbrem>" & l_SignInfo.dwRemSigne & "</nbrem>")
					l_sbInfoSign.Append("<nbrec>" & l_SignInfo.dwRecSigne & "</nbrec>")
					l_sbInfoSign.Append("<nbremrej>" & l_SignInfo.dwRemRejet & "</nbremrej>")
					l_sbInfoSign.Append("<nbrecrej>" & l_SignInfo.dwRecRejet & "</nbrecrej>")
					l_sbInfoSign.Append("<nbremref>" & l_SignInfo.dwRemRefus & "</nbremref>")
					l_sbInfoSign.Append("<nbrecref>" & l_SignInfo.dwRecRefus & "</nbrecref>")

				End If

				l_sbInfoSign.Append("</row>")

			End If

			' FIN ARBRE XML DES SIGNATURES

			l_sbInfoSign.Append("</infosign>")
			' Only the recordset is closed; the command and its connection belong to the caller.
			l_Rs_Pref.Close()
			l_Rs_Pref = Nothing

			l_lstSIGN = l_sbInfoSign.ToString()

		Catch e As Exception

			'Libération des objets
			FreeDbContext(l_Rs_Pref, Nothing, Nothing, 0)

			' On failure only the recordset is freed, because the command and its connection
			' belong to the caller; the error is reported as [26016].
			If (Me.WriteStackTrace = False) Then
				Me.WriteStackTrace = True
				RaiseComException("[26016]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[26016]" & e.Message)
			End If

		Finally
			l_sbGetDataForSpecialCols = Nothing

		End Try

		Return l_lstSIGN

	End Function

End Class
