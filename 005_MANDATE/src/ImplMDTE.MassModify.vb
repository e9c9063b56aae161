#If Not XCOMLIGHT Then
#If Not CBI_LIGHT Then
Imports System.Text
Imports ADODB

Imports System.Xml
Imports System.Security.Permissions


Partial Public Class ImplMDTE : Inherits BASE

#Region "Fonctions Publiques"


#Region "ImplMdfMasse"


    ''--------------------------------------------------------------------------------------------------
    ''	ImplMdfMasse: Modification en masse d'un mandat
    ''	In 	: datas, p_blnGoAsyncMode (false pour lancer une transaction classique,True pour initialisation
    ''          d'une transaction asynchrone)
    ''          p_lngNbMandatMdf = 0 GI97_ACTION_MDFMASS
    ''	Out	: xml
    ''--------------------------------------------------------------------------------------------------
    Public Function ImplMdfMasse(ByRef p_objValues As REQUESTDATA, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbMandatMdf As Long, ByVal p_blnAsyncMode As Boolean) As String
        ' NB_REF and NB_REF_RMV are only handed to goAsyncMode. NB_REF_ALL chooses between the
        ' "ALL" branch and the per-id batch branch. NB_REF_RQ is turned into an id list by
        ' m_ToIdList and spliced into IN (...) clauses.
        Dim l_strNbRef As String
        Dim l_strNbRefRmv As String
        Dim l_strNbRefAll As String
        Dim l_strNbRefRq As String
        ' Used only in the non-ALL branch. Entries from index 1 onward are read as key=value
        ' strings whose value part is a mandate id.
        Dim l_arrParam() As String
        Dim l_intLoop As Integer
        Dim l_intIdx As Integer
        Dim l_strInitref As String
        ' Each pair is an old value and a new value; a pair left empty skips its update.
        Dim l_strNewref As String
        Dim l_strInit_Crean As String
        Dim l_strNew_Crean As String
        Dim l_strInit_Ics As String
        Dim l_strNew_Ics As String

        Dim l_objConnection As New ADODB.Connection
        Dim l_objCommand As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 512)
        Dim l_strXML As New StringBuilder("", 4096)
        ' In the ALL branch this holds ids to exclude, as left by goAsyncMode. In the other branch
        ' it is rebuilt here as a comma-separated batch of ids and emptied after each flush.
        Dim l_strMandat As New StringBuilder("", 3072)
        Dim l_objRecordset As ADODB.Recordset = Nothing
        ' Stays 0 unless BeginTrans ran, and is handed to FreeDbContext when an exception occurs.
        Dim l_intTransID As Integer = 0
        Dim l_strFilters As New StringBuilder("", 512)
        ' Receives the affected-row count through the RecordsAffected out-argument of
        ' Command.Execute.
        Dim l_objNbRows As Object = Nothing
        ' Rows changed by the reference updates (explicit or generated) and by the creditor/ICS
        ' update, kept apart so each can be reported on its own.
        Dim l_lngMdfNbRows As Long = 0
        Dim l_lngMdfCreAnIcsNbRows As Long = 0
        Dim l_strCheckRefAuto As String = ""

        ' The empty string is what the async path and an early failure leave as the result.
        ImplMdfMasse = ""

        Try
            ' Outputs are reset first, so only a completed synchronous run reports a count and
            ' only goAsyncMode can raise the async flag.
            p_lngNbMandatMdf = 0
            p_blnGoAsyncMode = False
            l_strInitref = ""
            l_strNewref = ""
            l_strInit_Crean = ""
            l_strNew_Crean = ""
            l_strInit_Ics = ""
            l_strNew_Ics = ""
            ' Unlike the optional keys read further down, these four are read without a Nothing
            ' check. NB_REF_ALL is trimmed before its exact comparison with "ALL".
            l_strNbRef = p_objValues.item("NB_REF").ToString
            l_strNbRefRmv = p_objValues.item("NB_REF_RMV").ToString
            l_strNbRefAll = p_objValues.item("NB_REF_ALL").ToString.Trim
            l_strNbRefRq = m_ToIdList(p_objValues.item("NB_REF_RQ").ToString)

            'BUG CONNEXION CLIENTE EN PLUS DANS LE POOL ---- CLOSE CONNEXION
            InitCommand(l_objCommand, False)

            ' Cursor location and isolation level are set before Open; read-uncommitted applies
            ' only when Dsn_FiType is 1.
            l_objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_objConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_objConnection.Open(Dsn_Fi)
            InitConnection(l_objConnection)

            l_objCommand.ActiveConnection = l_objConnection

            ' The MASTERMDTE access check runs on the opened command before any request value is
            ' acted on.
            If Not MyBase.IsMdtAccess(Me.Entity_Name, l_objCommand, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Optional keys: a missing one leaves its variable empty, which disables the matching
            ' update further down.
            If Not p_objValues.item("initref") Is Nothing Then
                l_strInitref = p_objValues.item("initref").ToString
            End If
            If Not p_objValues.item("newref") Is Nothing Then
                l_strNewref = p_objValues.item("newref").ToString
            End If
            If Not p_objValues.item("CHECKREFAUTO") Is Nothing Then
                l_strCheckRefAuto = p_objValues.item("CHECKREFAUTO").ToString
            End If

            If Not p_objValues.item("INIT_CREAN") Is Nothing Then
                l_strInit_Crean = p_objValues.item("INIT_CREAN").ToString
            End If
            If Not p_objValues.item("NEW_CREAN") Is Nothing Then
                l_strNew_Crean = p_objValues.item("NEW_CREAN").ToString
            End If
            If Not p_objValues.item("INIT_ICS") Is Nothing Then
                l_strInit_Ics = p_objValues.item("INIT_ICS").ToString
            End If
            If Not p_objValues.item("NEW_ICS") Is Nothing Then
                l_strNew_Ics = p_objValues.item("NEW_ICS").ToString
            End If

            ' If goAsyncMode returns True and the caller is not already running in async mode, no
            ' update is made. The method only raises p_blnGoAsyncMode and returns an empty string.
            ' With p_blnAsyncMode True, the work always runs synchronously here.
            If MyBase.goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, _
                                l_strMandat, l_arrParam, l_objCommand, "MDTMASTER", "MDTMASTER.IDMANDAT", "", False) _
                AndAlso Not p_blnAsyncMode Then
                p_blnGoAsyncMode = True
            End If

            If Not p_blnGoAsyncMode Then

                ' Every update and report query of either branch runs inside this single
                ' transaction, which is committed only after all batches and the XML trailer are
                ' done.
                l_intTransID = l_objConnection.BeginTrans

                ' String.Compare here is case-sensitive, so only exactly "ALL" (after trimming)
                ' selects this branch.
                If String.Compare(l_strNbRefAll, "ALL") = 0 Then

                    ' An empty id list changes nothing, but the transaction is still committed and
                    ' the date/count trailer is still produced.
                    If Not String.IsNullOrEmpty(l_strNbRefRq) Then

                        'Traitement du changement de reference automatique
                        'mis a la priorite la plus haute, ne sera envisage que si aucun autre traitement 
                        'n'a été lancé sur MDTMASTER dans la même modif masse
                        If Not String.IsNullOrEmpty(l_strInitref) AndAlso Not String.IsNullOrEmpty(l_strNewref) Then
                            ' Explicit reference replacement. It touches only this entity's
                            ' mandates with STATUS 0 or 3 that are in the requested id list and
                            ' whose current REFERENCE equals initref. When both initref and newref
                            ' are given, CHECKREFAUTO is ignored, because the ElseIf below is
                            ' never reached.
                            l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")
                            l_strFilters.Append("  and MDTMASTER.VPNAME = '")
                            l_strFilters.Append(Me.Entity_Name)
                            l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                            l_strFilters.Append(l_strNbRefRq)
                            l_strFilters.Append(") ")
                            l_strFilters.Append(" and MDTMASTER.REFERENCE = N'")
                            ' Single quotes are doubled so the value stays inside one N'...'
                            ' literal.
                            l_strFilters.Append(l_strInitref.Replace("'", "''"))
                            l_strFilters.Append("'")
                            ' This branch never builds l_strMandat itself. Any ids it holds after
                            ' goAsyncMode are excluded from the update.
                            If l_strMandat.Length <> 0 Then
                                l_strFilters.Append(" and MDTMASTER.IDMANDAT not in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(")")
                            End If
                            ' Clearing PDF and setting ID_LAST_ACTION to 2 marks each changed
                            ' mandate for regeneration.
                            l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 2, REFERENCE = N'")
                            l_strSQL.Append(l_strNewref.Replace("'", "''"))
                            l_strSQL.Append("'")
                            l_strSQL.Append(" WHERE ")
                            l_strSQL.Append(l_strFilters)
                            l_objCommand.CommandText = l_strSQL.ToString
                            l_objCommand.Execute(l_objNbRows)
                            l_strSQL.Remove(0, l_strSQL.Length)
                            ' Assigned rather than added, because this branch issues at most one
                            ' reference update.
                            l_lngMdfNbRows = l_objNbRows
                            l_strFilters.Remove(0, l_strFilters.Length)
                        
                            'Traitement du changement de reference avec calcul automatique
                        ElseIf String.Compare(l_strCheckRefAuto, "OK") = 0 Then

                            ' Generated reference: the filter has no REFERENCE condition, so every
                            ' eligible mandate in the list gets a new value computed per row.
                            l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")
                            l_strFilters.Append("  and MDTMASTER.VPNAME = '")
                            l_strFilters.Append(Me.Entity_Name)
                            l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                            l_strFilters.Append(l_strNbRefRq)
                            l_strFilters.Append(") ")
                            If l_strMandat.Length <> 0 Then
                                l_strFilters.Append(" and MDTMASTER.IDMANDAT not in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(")")
                            End If
                            l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 2, REFERENCE = ")
                            ' The same genRum function is called schema-qualified with dbo when
                            ' Dsn_FiType is 1, and unqualified otherwise.
                            If Dsn_FiType = 1 Then
                                l_strSQL.Append("dbo.genRum(IDMANDAT,DATE_MIGR_FLAG,SCHEMASDD,RECURRENCE,CNT_NUM_ID,PAYE)")
                            Else
                                l_strSQL.Append("genRum(IDMANDAT,DATE_MIGR_FLAG,SCHEMASDD,RECURRENCE,CNT_NUM_ID,PAYE)")
                            End If

                            l_strSQL.Append(" WHERE ")
                            l_strSQL.Append(l_strFilters)
                            l_objCommand.CommandText = l_strSQL.ToString
                            l_objCommand.Execute(l_objNbRows)
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_lngMdfNbRows = l_objNbRows
                            l_strFilters.Remove(0, l_strFilters.Length)
                        End If

                        ' The creditor/ICS change needs all four values and runs after the
                        ' reference update. CLng throws on a non-numeric ICS value, which lands in
                        ' the catch below.
                        If Not String.IsNullOrEmpty(l_strInit_Crean) AndAlso Not String.IsNullOrEmpty(l_strNew_Crean) AndAlso Not String.IsNullOrEmpty(l_strInit_Ics) AndAlso Not String.IsNullOrEmpty(l_strNew_Ics) Then
                            l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")

                            l_strFilters.Append("  and MDTMASTER.VPNAME = '")
                            l_strFilters.Append(Me.Entity_Name)

                            l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                            l_strFilters.Append(l_strNbRefRq)
                            l_strFilters.Append(") ")

                            l_strFilters.Append(" and MDTMASTER.PAYE = N'")
                            l_strFilters.Append(l_strInit_Crean.Replace("'", "''"))
                            l_strFilters.Append("'")

                            l_strFilters.Append(" and MDTMASTER.IDICS = ")
                            l_strFilters.Append(CLng(l_strInit_Ics))

                            If l_strMandat.Length <> 0 Then
                                l_strFilters.Append(" and MDTMASTER.IDMANDAT not in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(")")
                            End If
                            ' SET expressions see the row as it was before the update, so
                            ' ID_LAST_ACTION becomes 19 where PDF was already NULL and 2 where it
                            ' held a value. A row that the reference update has just matched
                            ' already has PDF NULL, so it ends with 19.
                            l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = CASE WHEN PDF IS NULL THEN 19 ELSE 2 END, PAYE = N'")
                            l_strSQL.Append(l_strNew_Crean.Replace("'", "''"))
                            l_strSQL.Append("'")
                            l_strSQL.Append(", IDICS = ")
                            l_strSQL.Append(CLng(l_strNew_Ics))
                            l_strSQL.Append(" WHERE ")
                            l_strSQL.Append(l_strFilters)
                            l_objCommand.CommandText = l_strSQL.ToString
                            l_objCommand.Execute(l_objNbRows)
                            l_strSQL.Remove(0, l_strSQL.Length)
                            ' Counted separately from the reference updates and reported as
                            ' ncreanics.
                            l_lngMdfCreAnIcsNbRows = l_objNbRows
                            l_strFilters.Remove(0, l_strFilters.Length)
                        End If

                        ' The report runs only if at least one row changed and Gen_Rpt is set.
                        If l_lngMdfNbRows <> 0 OrElse l_lngMdfCreAnIcsNbRows <> 0 Then
                            If Gen_Rpt Then
                                'Generation du rapport XML
                                l_strSQL.Append(" SELECT MDTMASTER.IDMANDAT,MDTMASTER.REFERENCE,ENTITE.NOM,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL FROM MDTMASTER ")
                                l_strSQL.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
                                ' Left joins keep mandates that have no matching ENTITE or ICS
                                ' row; those columns come back null.
                                l_strSQL.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.IDICS = ICS.IDICS AND ICS.VPNAME = '")
                                l_strSQL.Append(Me.Entity_Name)
                                l_strSQL.Append("'")

                                l_strSQL.Append(" WHERE MDTMASTER.STATUS IN (0,3) and MDTMASTER.VPNAME = '")
                                l_strSQL.Append(Me.Entity_Name)
                                l_strSQL.Append("' and MDTMASTER.IDMANDAT in (")
                                l_strSQL.Append(l_strNbRefRq)
                                l_strSQL.Append(") ")
                                If l_strMandat.Length <> 0 Then
                                    l_strSQL.Append(" and MDTMASTER.IDMANDAT not in (")
                                    l_strSQL.Append(l_strMandat.ToString)
                                    l_strSQL.Append(")")
                                End If
                                ' Runs on the same command, so it reads the rows as just changed
                                ' inside the open transaction. It appends one <mdf> block to
                                ' l_strXML.
                                m_GenRptMdf(l_strSQL.ToString, l_objCommand, l_strXML)

                            End If
                        End If
                    End If
                Else
                    ' Index 0 is skipped. The value is the text after the first '='. For example,
                    ' "id=42" gives an index of 2 and Substring(3, 5-1-2), which is "42", and CLng
                    ' fails on non-numeric text. With one entry or fewer, the loop never runs.
                    For l_intLoop = 1 To l_arrParam.GetLength(0) - 1
                        l_intIdx = l_arrParam(l_intLoop).IndexOf("="c)
                        If l_strMandat.Length = 0 Then
                            l_strMandat.Append(CLng(l_arrParam(l_intLoop).Substring(l_intIdx + 1, l_arrParam(l_intLoop).Length - 1 - l_intIdx)))
                        Else
                            l_strMandat.Append(",")
                            l_strMandat.Append(CLng(l_arrParam(l_intLoop).Substring(l_intIdx + 1, l_arrParam(l_intLoop).Length - 1 - l_intIdx)))
                        End If

                        ' A batch is flushed once its id list passes 2500 characters or at the
                        ' last entry, so a long selection becomes several UPDATE statements with
                        ' bounded IN lists.
                        If l_strMandat.Length > 2500 OrElse l_intLoop = l_arrParam.GetLength(0) - 1 Then

                            'Traitement du changement de reference automatique
                            'mis a la priorite la plus haute, ne sera envisage que si aucun autre traitement 
                            'n'a été lancé sur MDTMASTER dans la même modif masse
                            If Not String.IsNullOrEmpty(l_strInitref) AndAlso Not String.IsNullOrEmpty(l_strNewref) Then
                                ' Same rules as the ALL branch, except the IN list is the current
                                ' batch and there is no exclusion list.
                                l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")

                                l_strFilters.Append(" and MDTMASTER.VPNAME = '")
                                l_strFilters.Append(Me.Entity_Name)

                                l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(") ")

                                l_strFilters.Append(" and MDTMASTER.REFERENCE = N'")
                                l_strFilters.Append(l_strInitref.Replace("'", "''"))
                                l_strFilters.Append("'")

                                l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 2, REFERENCE = N'")
                                l_strSQL.Append(l_strNewref.Replace("'", "''"))
                                l_strSQL.Append("'")
                                l_strSQL.Append(" WHERE ")
                                l_strSQL.Append(l_strFilters)
                                l_objCommand.CommandText = l_strSQL.ToString
                                l_objCommand.Execute(l_objNbRows)
                                l_strSQL.Remove(0, l_strSQL.Length)
                                ' Added rather than assigned, so the count covers all batches.
                                l_lngMdfNbRows += l_objNbRows
                                l_strFilters.Remove(0, l_strFilters.Length)

                                'Traitement du changement de reference avec calcul automatique
                            ElseIf String.Compare(l_strCheckRefAuto, "OK") = 0 Then

                                ' Generated reference for the batch: every eligible mandate in it
                                ' gets genRum's value, with no condition on the current REFERENCE.
                                l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")

                                l_strFilters.Append(" and MDTMASTER.VPNAME = '")
                                l_strFilters.Append(Me.Entity_Name)

                                l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(") ")

                                l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 2, REFERENCE = ")
                                If Dsn_FiType = 1 Then
                                    l_strSQL.Append("dbo.genRum(IDMANDAT,DATE_MIGR_FLAG,SCHEMASDD,RECURRENCE,CNT_NUM_ID,PAYE)")
                                Else
                                    l_strSQL.Append("genRum(IDMANDAT,DATE_MIGR_FLAG,SCHEMASDD,RECURRENCE,CNT_NUM_ID,PAYE)")
                                End If

                                l_strSQL.Append(" WHERE ")
                                l_strSQL.Append(l_strFilters)
                                l_objCommand.CommandText = l_strSQL.ToString
                                l_objCommand.Execute(l_objNbRows)
                                l_strSQL.Remove(0, l_strSQL.Length)
                                l_lngMdfNbRows += l_objNbRows
                                l_strFilters.Remove(0, l_strFilters.Length)
                            End If

                            ' Same four-value requirement and same ID_LAST_ACTION rule as the ALL
                            ' branch, applied to the current batch only.
                            If Not String.IsNullOrEmpty(l_strInit_Crean) AndAlso Not String.IsNullOrEmpty(l_strNew_Crean) AndAlso Not String.IsNullOrEmpty(l_strInit_Ics) AndAlso Not String.IsNullOrEmpty(l_strNew_Ics) Then
                                l_strFilters.Append(" MDTMASTER.STATUS IN (0,3) ")

                                l_strFilters.Append(" and MDTMASTER.VPNAME = '")
                                l_strFilters.Append(Me.Entity_Name)

                                l_strFilters.Append("' and MDTMASTER.IDMANDAT in (")
                                l_strFilters.Append(l_strMandat.ToString)
                                l_strFilters.Append(") ")

                                l_strFilters.Append(" and MDTMASTER.PAYE = N'")
                                l_strFilters.Append(l_strInit_Crean.Replace("'", "''"))
                                l_strFilters.Append("'")

                                l_strFilters.Append(" and MDTMASTER.IDICS = ")
                                l_strFilters.Append(CLng(l_strInit_Ics))

                                l_strSQL.Append("UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = CASE WHEN PDF IS NULL THEN 19 ELSE 2 END, PAYE = N'")
                                l_strSQL.Append(l_strNew_Crean.Replace("'", "''"))
                                l_strSQL.Append("'")
                                l_strSQL.Append(", IDICS = ")
                                l_strSQL.Append(CLng(l_strNew_Ics))
                                l_strSQL.Append(" WHERE ")
                                l_strSQL.Append(l_strFilters)
                                l_objCommand.CommandText = l_strSQL.ToString
                                l_objCommand.Execute(l_objNbRows)
                                l_strSQL.Remove(0, l_strSQL.Length)
                                ' Running total across batches, reported as ncreanics.
                                l_lngMdfCreAnIcsNbRows += l_objNbRows
                                l_strFilters.Remove(0, l_strFilters.Length)
                            End If

                            ' The test uses running totals. Once any earlier batch changed rows,
                            ' every later batch also gets its own <mdf> block, even when that
                            ' batch changed nothing.
                            If l_lngMdfNbRows <> 0 OrElse l_lngMdfCreAnIcsNbRows <> 0 Then
                                If Gen_Rpt Then
                                    'Generation du rapport XML
                                    l_strSQL.Append(" SELECT MDTMASTER.IDMANDAT,MDTMASTER.REFERENCE,ENTITE.NOM,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL FROM MDTMASTER ")
                                    l_strSQL.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
                                    l_strSQL.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.IDICS = ICS.IDICS AND ICS.VPNAME = '")
                                    l_strSQL.Append(Me.Entity_Name)
                                    l_strSQL.Append("'")

                                    l_strSQL.Append(" WHERE MDTMASTER.STATUS IN (0,3) AND MDTMASTER.VPNAME = '")
                                    l_strSQL.Append(Me.Entity_Name)
                                    l_strSQL.Append("' and MDTMASTER.IDMANDAT in (")
                                    l_strSQL.Append(l_strMandat.ToString)
                                    l_strSQL.Append(") ")
                                    m_GenRptMdf(l_strSQL.ToString, l_objCommand, l_strXML)
                                    ' Cleared here because later batches reuse the same builder
                                    ' for their next UPDATE.
                                    l_strSQL.Remove(0, l_strSQL.Length)
                                End If
                            End If

                            ' Emptying the batch makes the next id start a new list without a
                            ' leading comma.
                            l_strMandat.Remove(0, l_strMandat.Length)
                        End If
                    Next
                End If

                ' &H409 is the English (United States) locale ID, which gets a month-first date;
                ' any other locale gets day-first. InvariantInfo keeps the separators fixed as '/'
                ' and ':'.
                If Gen_Rpt Then
                    l_strXML.Append("<date>")
                    If GetThreadLocale() = &H409 Then
                        l_strXML.Append(Date.Now.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    Else
                        l_strXML.Append(Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    End If
                    l_strXML.Append("</date>")

                    ' The result is a fragment, not a rooted document: zero or more <mdf> blocks,
                    ' then <date>, <nref> and <ncreanics> side by side.
                    l_strXML.Append("<nref>")
                    l_strXML.Append(l_lngMdfNbRows.ToString)
                    l_strXML.Append("</nref>")
                    l_strXML.Append("<ncreanics>")
                    l_strXML.Append(l_lngMdfCreAnIcsNbRows.ToString)
                    l_strXML.Append("</ncreanics>")

                End If

                ' Commit comes last, so the report and counts are built before the changes become
                ' visible to other connections.
                l_objConnection.CommitTrans()

                ' The two counts are simply summed. A mandate changed by both the reference update
                ' and the creditor/ICS update is counted twice.
                p_lngNbMandatMdf = l_lngMdfNbRows + l_lngMdfCreAnIcsNbRows

            End If

            ' On the async path nothing was appended, so the caller gets the empty string together
            ' with p_blnGoAsyncMode True.
            l_objCommand = Nothing
            l_objConnection.Close()
            l_objConnection = Nothing

            ImplMdfMasse = l_strXML.ToString

        Catch ex As Exception
            ' FreeDbContext receives the transaction id, which is 0 if BeginTrans was never
            ' reached. Once WriteStackTrace is set, later errors carry only the message, without
            ' the stack trace wrapped in <!-- -->.
            FreeDbContext(l_objRecordset, l_objCommand, l_objConnection, l_intTransID)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61020]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[61020]" + ex.Message)
            End If
        Finally
            ' All builders and strings are released whether the method succeeds or fails.
            l_strMandat = Nothing
            l_strSQL = Nothing
            l_strXML = Nothing
            l_strFilters = Nothing

            l_strInitref = Nothing
            l_strNewref = Nothing
            l_strInit_Crean = Nothing
            l_strCheckRefAuto = Nothing
            l_strNew_Crean = Nothing
            l_strInit_Ics = Nothing
            l_strNew_Ics = Nothing
            l_strNbRef = Nothing
            l_strNbRefRmv = Nothing
            l_strNbRefAll = Nothing
            l_strNbRefRq = Nothing
        End Try
    End Function

#End Region
#End Region

#Region "Fonctions Privees"
#Region "m_GenRptMdf"
    ''' <summary>
    ''' Runs the caller's report query and appends one &lt;mdf&gt; block with one &lt;item&gt; per
    ''' row. It overwrites p_oCmd.CommandText, so the caller must set the text again before its next
    ''' Execute. An empty result still yields &lt;mdf&gt;&lt;/mdf&gt;.
    ''' </summary>
    Private Sub m_GenRptMdf(ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, ByRef p_strXml As System.Text.StringBuilder)
        Dim l_objRecordset As ADODB.Recordset = Nothing
        Dim l_arrDetails As System.Array
        Dim l_intLoop As Integer
        Dim l_strFilters As New StringBuilder("", 1024)

        Try
            p_oCmd.CommandText = p_strSQL
            l_objRecordset = p_oCmd.Execute

            p_strXml.Append("<mdf>")
            If Not l_objRecordset.EOF Then

                ' GetRows returns a two-dimensional array indexed as (field, row), so dimension 1
                ' is the row count. Field order follows the SELECT: IDMANDAT, REFERENCE, NOM,
                ' ICS_LABEL.
                l_arrDetails = l_objRecordset.GetRows
                l_objRecordset.Close()
                l_objRecordset = Nothing

                For l_intLoop = 0 To l_arrDetails.GetLength(1) - 1
                    p_strXml.Append("<item>")
                    p_strXml.Append("<id>")
                    ' The numeric id is written as plain text; the text fields below are wrapped
                    ' in CDATA.
                    p_strXml.Append(l_arrDetails.GetValue(0, l_intLoop).ToString)
                    p_strXml.Append("</id>")

                    p_strXml.Append("<ref><![CDATA[")
                    ' Appended as an object, so a null REFERENCE becomes an empty string through
                    ' DBNull's ToString.
                    p_strXml.Append(l_arrDetails.GetValue(1, l_intLoop))
                    p_strXml.Append("]]></ref>")

                    p_strXml.Append("<crean><![CDATA[")
                    ' ENTITE.NOM is reported as the creditor; when the left join finds no entity,
                    ' the value is null and prints empty.
                    p_strXml.Append(l_arrDetails.GetValue(2, l_intLoop).ToString)
                    p_strXml.Append("]]></crean>")

                    p_strXml.Append("<ics><![CDATA[")
                    ' ICS_LABEL is null, and so prints empty, when no ICS row of this entity
                    ' matches.
                    p_strXml.Append(l_arrDetails.GetValue(3, l_intLoop).ToString)
                    p_strXml.Append("]]></ics>")
                    p_strXml.Append("</item>")
                Next l_intLoop
            Else
                ' Closed here because GetRows was not called on an empty recordset.
                l_objRecordset.Close()
            End If
            p_strXml.Append("</mdf>")
            l_objRecordset = Nothing
        Catch ex As Exception
            ' Only the recordset is released here; the command and connection belong to the
            ' caller, whose catch frees them. The error code 61021 tells report failures apart
            ' from update failures (61020).
            FreeDbContext(l_objRecordset, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61021]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[61021]" + ex.Message)
            End If
        End Try
    End Sub

#End Region
#End Region

End Class

#End If
#End If
