Imports System.Text
Imports System.Runtime.InteropServices

Imports System.Security.Cryptography

Imports System
Imports System.Collections
Imports System.Xml
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class ImplMDTE
    Inherits BASE

    ''' <summary>
    ''' Text kept in a private constant; the members shown here do not read it.
    ''' </summary>
    Private Const ERROR1 As String = "Unknown Status"

    ''' <summary>
    ''' Created empty in New with an initial capacity of 10, so it is already allocated before any
    ''' method of the instance runs.
    ''' </summary>
    Private m_HashCalculRum As Hashtable = Nothing
    Private m_HashOptPdf As Hashtable = Nothing

    ''' <summary>
    ''' Win32 call that returns the locale identifier of the calling thread. The methods below
    ''' compare it with 1033 to choose month-first or day-first date text, so the output follows the
    ''' Win32 thread locale rather than the .NET CurrentCulture.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)>
    Private Shared Function GetThreadLocale() As Integer
    End Function

    ''' <summary>
    ''' Both hashtables are allocated here, so code that uses them can rely on them being
    ''' non-Nothing from construction on.
    ''' </summary>
    Public Sub New()
        m_HashCalculRum = New Hashtable(10)
        m_HashOptPdf = New Hashtable(10)
    End Sub

#Region "Information"
    '---------------------------------------------------------------------------
    ' Name				:	ImplList()
    ' Inputs			:	[in] display page
    '					:	[in] string search
    '					:	[in] compare the string search with the field to list
    '					:	[in] Fields where compare the string search (*$*)
    '					:	[in] Integer filter 
    ' Returns			:	XML information mandat list 
    ' Description : display Mandat	list
    '---------------------------------------------------------------------------

    Public Function ImplList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String,
                             Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "",
                             Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strWhere As String = "",
                             Optional ByVal p_iFilterId As Integer = 0) As String
        ' The result XML is built in one pass in this order: the <values> header, then the
        ' pagination block from GetPagination, then the <lstmdt> rows.
        Dim sXml As New StringBuilder("", 4096) 'result xml string
        Dim sSQL As New StringBuilder("", 512) 'other sql request
        Dim sSQLCount As New StringBuilder("", 1024) 'sql request number of element
        Dim sSQLValues As New StringBuilder("", 1024) 'Sql request get element values
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim oRs As ADODB.Recordset = Nothing
        Dim oElements As Array
        Dim iCount As Integer
        Dim iTransLevel As Integer = 0
        Dim sSelectAll As New StringBuilder("", 256)
        Dim bList As Boolean
        Dim bPag As Boolean
        ' Extra native SQL conditions keyed by the strings "700" and "711". They are handed to
        ' FormatRequestWithException together with the filter id when a filter is requested.
        Dim hDynNativeField As Hashtable = New Hashtable(2)

        ' Default result until a full XML string has been built.
        ImplList = ""

        Try
            InitCommand(oCmd, True)

            'Utilisation d'un curseur client.
            'Cela permet d'avoir le bon recordcount avec un curseur adodb
            oCnx.CursorLocation = Global.ADODB.CursorLocationEnum.adUseClient
            'Open db connection
            oCnx.Open(Dsn_Fi)
            ' Runs after Open because it works on an open connection; the command is attached to
            ' that connection on the next line.
            InitConnection(oCnx)
            ' Every query below, including those run inside GetPagination and the privilege
            ' helpers, goes through this one command and therefore through this one connection.
            oCmd.ActiveConnection = oCnx

            'Controls if Mandates access are ok
            If Not IsMdtAccess(Me.Entity_Name, oCmd, "MASTERMDTE") Then
                ' Refusal raises the named resource error before any transaction is opened or any
                ' list query is built.
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            'Get List View Privilege
            OptionViewList("MANDATFR", "1", Entity_Name, oCmd, bList, bPag)

            'Dans le cas d'une base Oracle, si le privilège
            'List View est défini le choix de l'utilisateur est annulé.
            If bList AndAlso Dsn_FiType = 1 Then
                ' ADO applies IsolationLevel when the next BeginTrans runs, so it must be set
                ' before the transaction is started further down. When bList is set and Dsn_FiType
                ' is 1, the reads therefore run at read-uncommitted level.
                oCnx.IsolationLevel = Global.ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            'Optimization for a really enormous DB (80 000 mandates for one entity) with no search, if PAGINATION priv is set.
            'It will answer to "What is the nb of steps in the pagination?" and no more.
            If bPag AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                'We get the number of mandates into the entity
                'Test if Oracle.
                sXml.Append(Me.GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), oCmd, ""))
                ' Early exit that returns only the pagination block, with a fixed page size of
                ' "20". The count query returns a constant 0 instead of scanning MDTMASTER, and
                ' the text without FROM DUAL is used when Dsn_FiType is 1. No transaction has been
                ' opened yet, so there is nothing to roll back.
                oCmd = Nothing
                'Close the db connection
                oCnx.Close()
                oCnx = Nothing
                'We send back the result to component result
                ImplList = sXml.ToString()
                ' Neither <values> nor <lstmdt> is produced on this path.
                Return ImplList
            End If

            If String.IsNullOrEmpty(p_strPageSize) Then
                ' An empty page size defaults to 20 rows only when the early pagination path above
                ' was not taken.
                p_strPageSize = "20"
            End If
            'Starts transaction
            iTransLevel = oCnx.BeginTrans()

            ' A filter id of 0 or below adds no extra conditions, and p_strWhere is used exactly
            ' as the caller passed it.
            If p_iFilterId > 0 Then
                'Add Where conditions
                hDynNativeField.Add("700", String.Concat("MDTMASTER.IDMANDAT IN (SELECT MDTEGRPMDT.IDMANDAT FROM MDTEGRPMDT,MDTEGRP,MDTEGRPUSR " &
                                                        "WHERE MDTEGRPUSR.IDGRP = MDTEGRP.IDGRP AND MDTEGRPMDT.IDGRP = MDTEGRP.IDGRP AND MDTEGRP.VPNAME = '", Entity_Name, "'" &
                                                        " AND MDTEGRPUSR.VUNAME = '", User_Name, "'  AND *$*EXCEPT*$*)"))

                ' Keeps only mandates that have at least one history row for this entity with
                ' ID_ACTION 1, 2, 15 or 16 and STATUS 0 or 3. The inner GROUP BY reduces those
                ' rows to one per IDMANDAT, carrying the latest DATE_TIME_CREA. The *$*EXCEPT*$*
                ' marker is left in the text for FormatRequestWithException to process.
                hDynNativeField.Add("711", String.Concat("MDTMASTER.IDMANDAT IN (SELECT MDTMASTERHST.IDMANDAT FROM (select max(DATE_TIME_CREA) AS DATE_TIME_CREA,IDMANDAT from MDTMASTERHST ",
                                                         "WHERE VPNAME='", Entity_Name, "' AND (ID_ACTION = 1 OR ID_ACTION = 2 OR ID_ACTION = 15 OR ID_ACTION = 16) AND (STATUS = 0 OR STATUS = 3) GROUP BY IDMANDAT) MDTMASTERHST WHERE *$*EXCEPT*$*)"))

                'Construct the String condition with the other ASE fields where
                'and the fields added in hDynNativeField
                FormatRequestWithException(oCmd, p_iFilterId, sSQL, hDynNativeField)
                'Append ASE conditions
                p_strWhere = p_strWhere & sSQL.ToString()
            End If

            'Build The Request Sql to get the number of mandates
            sSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTMASTER")
            ' The count query uses the same joins and WHERE text as the values query, so the total
            ' given to GetPagination matches the rows that can be paged.
            sSQLCount.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
            sSQLCount.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
            sSQLCount.Append(" WHERE MDTMASTER.VPNAME = '")
            sSQLCount.Append(Entity_Name)
            sSQLCount.Append("' ")
            ' p_strWhere is appended directly after the quoted entity name. It must therefore be
            ' empty or begin with a connector such as " AND ". The same text is reused in the
            ' count query, the values query and the select-all query. The select-all query has no
            ' ENTITE or BENEF join and uses unqualified column names.
            sSQLCount.Append(p_strWhere)
            'Build the request Sql to list mandates and get mandates values
            sSQLValues.Append("SELECT MDTMASTER.IDMANDAT,MDTMASTER.REFERENCE,MDTMASTER.SCHEMASDD,MDTMASTER.PAYE,ENTITE.NOM,MDTMASTER.PAYEUR,MDTMASTER.DATE_SIGN,MDTMASTER.RECURRENCE,MDTMASTER.STATUS,BENEF.BENEF_LABEL,")
            sSQLValues.Append("BENEF.BENEF_COUNTRY,BENEF.BENEF_BANK_NAME,")
            sSQLValues.Append("BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_BIC_CODE,")
            sSQLValues.Append("BENEF.BENEF_RIB_TYPE,BENEF.BENEF_TOWN,")
            sSQLValues.Append("BENEF.BENEF_BANK_TOWN,BENEF.BENEF_RIB,MDTMASTER.DATE_TIME_CREA,MDTMASTER.DATE_MIGR_FLAG")
            sSQLValues.Append(" FROM MDTMASTER ")
            sSQLValues.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
            sSQLValues.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
            sSQLValues.Append(" WHERE MDTMASTER.VPNAME = '")
            sSQLValues.Append(Entity_Name)
            sSQLValues.Append("' ")
            sSQLValues.Append(p_strWhere)

            'Build XML
            sXml.Append("<values>")
            ' These elements echo the caller's reference counts back unchanged inside CDATA. Only
            ' p_NbRefAll is trimmed.
            sXml.Append("<nb_ref><![CDATA[")
            sXml.Append(p_strNbRef)
            sXml.Append("]]></nb_ref>")
            sXml.Append("<nb_ref_rmv><![CDATA[")
            sXml.Append(p_strNbRefRmv)
            sXml.Append("]]></nb_ref_rmv>")
            sXml.Append("<nb_ref_all><![CDATA[")
            sXml.Append(p_NbRefAll.Trim)
            sXml.Append("]]></nb_ref_all>")
            sXml.Append("<nb_ref_rq><![CDATA[")
            ' Selects the IDMANDAT of every mandate that matches the filter, across all pages. Its
            ' text is returned in <nb_ref_rq> rather than executed here.
            sSelectAll.Append("SELECT IDMANDAT AS NUMELMNT FROM MDTMASTER WHERE VPNAME = '")
            sSelectAll.Append(Entity_Name)
            sSelectAll.Append("' ")
            sSelectAll.Append(p_strWhere)
            ' The query text goes through TxtToBase64Enc before it is placed in the CDATA section.
            sXml.Append(TxtToBase64Enc(sSelectAll.ToString()))
            sXml.Append("]]></nb_ref_rq>")
            sXml.Append("<EntityName><![CDATA[")
            sXml.Append(Entity_Name.Trim)
            sXml.Append("]]></EntityName>")
            sXml.Append("<FullEntityName><![CDATA[")
            sXml.Append(FullEntity_Name.Trim)
            sXml.Append("]]></FullEntityName>")
            sXml.Append("</values>")

            'Get the number of mandates 
            sXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, sSQLCount.ToString(), oCmd, ""))

            'Get the value of mandates
            oCmd.CommandText = Me.LimiteRow(sSQLValues.ToString(), p_strPageSize, p_strCurrentPage, "MDTMASTER.IDMANDAT DESC", Me.Dsn_FiType)
            ' The builder is emptied once its text has been copied into the command.
            sSQLValues.Remove(0, sSQLValues.Length)
            oRs = oCmd.Execute()
            'Get the value 
            If Not oRs.EOF Then
                ' GetRows returns a two-dimensional array indexed (field, row). The field indexes
                ' 0 to 19 used below follow the column order of the SELECT, so adding or moving a
                ' column means shifting every later index.
                oElements = oRs.GetRows()
                oRs.Close()
                oRs = Nothing
                'Build the list of mandates 
                If Validating_Privilege Then
                    ' The v attribute carries Validating_Privilege to the consumer as 1 or 0.
                    sXml.Append("<lstmdt v=""1"">")
                Else
                    sXml.Append("<lstmdt v=""0"">")
                End If
                ' GetLength(1) is the number of rows fetched. For a page size of 20 with 45
                ' matches, page 3 would normally hold 5 rows, depending on how LimiteRow pages.
                For iCount = 0 To oElements.GetLength(1) - 1
                    sXml.Append("<row>")
                    sXml.Append("<id>")
                    ' IDMANDAT is emitted without CDATA because it is numeric. Text columns below
                    ' are wrapped in CDATA so characters such as & or < in names do not break the
                    ' XML.
                    sXml.Append(oElements.GetValue(0, iCount).ToString())
                    sXml.Append("</id>")
                    sXml.Append("<ref><![CDATA[")
                    sXml.Append(oElements.GetValue(1, iCount).ToString())
                    sXml.Append("]]></ref>")
                    sXml.Append("<sch><![CDATA[")
                    sXml.Append(oElements.GetValue(2, iCount).ToString())
                    sXml.Append("]]></sch>")
                    sXml.Append("<paye><![CDATA[")
                    sXml.Append(oElements.GetValue(3, iCount).ToString())
                    sXml.Append("]]></paye>")
                    sXml.Append("<npaye><![CDATA[")
                    sXml.Append(oElements.GetValue(4, iCount).ToString())
                    sXml.Append("]]></npaye>")
                    sXml.Append("<payeur><![CDATA[")
                    sXml.Append(oElements.GetValue(5, iCount).ToString())
                    sXml.Append("]]></payeur>")
                    sXml.Append("<datesign>")
                    ' DATE_SIGN may be NULL. In that case <datesign> is left empty instead of
                    ' passing DBNull to CDate.
                    If Not (oElements.GetValue(6, iCount) Is DBNull.Value) Then
                        ' A signing date of 5 March 2024 becomes "03/05/2024" when the thread
                        ' locale is 1033 and "05/03/2024" otherwise. In a .NET custom format, "/"
                        ' is the current culture's date separator, so the separator can differ by
                        ' culture.
                        If GetThreadLocale() = 1033 Then
                            sXml.Append(CDate(oElements.GetValue(6, iCount)).ToString("MM/dd/yyyy"))
                        Else
                            sXml.Append(CDate(oElements.GetValue(6, iCount)).ToString("dd/MM/yyyy"))
                        End If
                    End If
                    sXml.Append("</datesign>")
                    sXml.Append("<reccur>")
                    ' RECURRENCE and STATUS are written as raw codes without CDATA. Turning them
                    ' into labels is left to the consumer.
                    sXml.Append(oElements.GetValue(7, iCount).ToString())
                    sXml.Append("</reccur>")
                    sXml.Append("<status>")
                    sXml.Append(oElements.GetValue(8, iCount).ToString())
                    sXml.Append("</status>")

                    sXml.Append("<benef_label><![CDATA[")
                    sXml.Append(oElements.GetValue(9, iCount).ToString())
                    sXml.Append("]]></benef_label>")
                    ' This wrapper groups the payer's bank and address fields from BENEF under one
                    ' element. The LEFT OUTER JOIN yields DBNull when no BENEF row matches, and
                    ' DBNull.ToString() gives empty text.
                    sXml.Append("<FormatToolTipPay>")
                    sXml.Append("<benef_country><![CDATA[")
                    sXml.Append(oElements.GetValue(10, iCount).ToString())
                    sXml.Append("]]></benef_country>")
                    sXml.Append("<benef_bank_name><![CDATA[")
                    sXml.Append(oElements.GetValue(11, iCount).ToString())
                    sXml.Append("]]></benef_bank_name>")
                    sXml.Append("<benef_bank_country><![CDATA[")
                    sXml.Append(oElements.GetValue(12, iCount).ToString())
                    sXml.Append("]]></benef_bank_country>")
                    sXml.Append("<benef_bic_code><![CDATA[")
                    sXml.Append(oElements.GetValue(13, iCount).ToString())
                    sXml.Append("]]></benef_bic_code>")
                    sXml.Append("<benef_rib_type>")
                    sXml.Append(oElements.GetValue(14, iCount).ToString())
                    sXml.Append("</benef_rib_type>")
                    sXml.Append("<benef_town><![CDATA[")
                    sXml.Append(oElements.GetValue(15, iCount).ToString())
                    sXml.Append("]]></benef_town>")
                    sXml.Append("<benef_bank_town><![CDATA[")
                    sXml.Append(oElements.GetValue(16, iCount).ToString())
                    sXml.Append("]]></benef_bank_town>")
                    sXml.Append("<benef_rib><![CDATA[")
                    sXml.Append(oElements.GetValue(17, iCount).ToString())
                    sXml.Append("]]></benef_rib>")
                    sXml.Append("</FormatToolTipPay>")
                    sXml.Append("<datecrea>")
                    ' DATE_TIME_CREA has no DBNull check. A NULL creation date makes CDate throw,
                    ' and the whole call ends in the 61000 handler.
                    If GetThreadLocale() = 1033 Then
                        ' The time part uses HH, a 24-hour clock, so 14:05:09 stays "14:05:09" in
                        ' both locale branches.
                        sXml.Append(CDate(oElements.GetValue(18, iCount)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        sXml.Append(CDate(oElements.GetValue(18, iCount)).ToString("dd/MM/yyyy HH:mm:ss"))
                    End If
                    sXml.Append("</datecrea>")
                    sXml.Append("<migr>")
                    ' DATE_MIGR_FLAG is written as its raw value.
                    sXml.Append(oElements.GetValue(19, iCount).ToString())
                    sXml.Append("</migr>")
                    sXml.Append("</row>")
                Next
                ' The <lstmdt> element is produced only when at least one row was returned. An
                ' empty page yields the header and pagination XML alone.
                sXml.Append("</lstmdt>")
            Else
                ' On EOF the recordset is released without Close. The connection is closed a few
                ' lines later.
                oRs = Nothing
            End If
            ' This path sends only SELECTs through the connection, so the rollback ends the
            ' transaction started with the chosen isolation level without undoing any change. The
            ' transaction must be ended before Close.
            oCmd = Nothing
            oCnx.RollbackTrans()
            'Close the db connection
            oCnx.Close()
            oCnx = Nothing
            'We send back the result to component result
            ImplList = sXml.ToString()
        Catch exc As Exception
            ' iTransLevel stays 0 when the failure happens before BeginTrans, which tells
            ' FreeDbContext whether a transaction was opened. The recordset, command and
            ' connection are passed in whatever state they reached.
            FreeDbContext(oRs, oCmd, oCnx, iTransLevel)
            ' The first handler to run while WriteStackTrace is false adds the stack trace inside
            ' an XML comment and sets the flag. Later handlers that see the flag add only their
            ' [code] prefix and the message, so the trace appears once per failure chain.
            If Not (Me.WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[61000]" + exc.Message + "<!--" + exc.StackTrace + "-->")
            Else
                RaiseComException("[61000]" + exc.Message)
            End If
        Finally
            ' Only the local builders and the hashtable are dropped here. The database objects are
            ' already Nothing on success or handed to FreeDbContext on failure.
            sSQLCount = Nothing
            sSQLValues = Nothing
            sSelectAll = Nothing
            sSQL = Nothing
            hDynNativeField = Nothing
        End Try
    End Function

#Region "MDTE View Add"

    '---------------------------------------------------------------------------
    ' Name				:	m_ViewAddMandat
    ' Inputs			:	[in,out] Xml string list of selected accounts   
    '				:	[in] REQUESTDATA Hashtable values
    ' Returns			:	xml string
    ' Description : Complete xml string 
    '---------------------------------------------------------------------------

    Private Sub m_ViewAddMandat(ByRef p_strXml As StringBuilder, ByRef p_oValues As REQUESTDATA)
        'Add the account into xml string
        Dim oEnum As IEnumerator
        ' Each key of the request data becomes an XML element named after the key, so keys must be
        ' valid XML element names. Elements appear in the order in which Keys enumerates.
        Try
            'Load values
            oEnum = p_oValues.Keys.GetEnumerator()
            While oEnum.MoveNext()
                p_strXml.Append("<")
                p_strXml.Append(oEnum.Current.ToString())
                p_strXml.Append("><![CDATA[")
                ' A key whose value is Nothing still produces an element, with empty CDATA. Other
                ' values are converted with ToString and trimmed, so " abc " becomes "abc".
                If Not (p_oValues(oEnum.Current.ToString()) Is Nothing) Then
                    p_strXml.Append(p_oValues(oEnum.Current.ToString()).ToString().Trim())
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(oEnum.Current.ToString())
                p_strXml.Append(">")
            End While

        Catch exc As Exception
            ' Same stack-trace handling as in ImplList, with error code 61002.
            If Not (Me.WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[61002]" + exc.Message + "<!--" + exc.StackTrace + "-->")
            Else
                RaiseComException("[61002]" + exc.Message)
            End If
        Finally
            oEnum = Nothing
        End Try

    End Sub

#End Region

#Region "MDTE View Modify"

    '---------------------------------------------------------------------------
    ' Name				:	m_ViewModMandat
    ' Inputs			:	[in,out] Xml string list of selected accounts   
    ' Returns			:	xml string
    ' Description : Complete xml string 
    '---------------------------------------------------------------------------

    Private Sub m_ViewModMandat(ByRef p_strXml As StringBuilder, ByVal p_strIdMandat As String, ByRef p_oValues As REQUESTDATA)
        'Add the account into xml string
        Dim oEnum As IEnumerator
        ' This overload echoes request data in the same way as m_ViewAddMandat. It differs by
        ' error code 61008, and overload resolution picks it when the third argument is
        ' REQUESTDATA rather than a Command.
        Try

            'Load values
            oEnum = p_oValues.Keys.GetEnumerator()
            While oEnum.MoveNext()
                p_strXml.Append("<")
                p_strXml.Append(oEnum.Current.ToString())
                p_strXml.Append("><![CDATA[")
                ' As in the add view, a Nothing value yields an empty CDATA element instead of
                ' being skipped.
                If Not (p_oValues(oEnum.Current.ToString()) Is Nothing) Then
                    p_strXml.Append(p_oValues(oEnum.Current.ToString()).ToString().Trim())
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(oEnum.Current.ToString())
                p_strXml.Append(">")
            End While

        Catch exc As Exception
            ' The stack-trace flag is handled the same way as in the other methods, with error
            ' code 61008.
            If Not (Me.WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[61008]" + exc.Message + "<!--" + exc.StackTrace + "-->")
            Else
                RaiseComException("[61008]" + exc.Message)
            End If
        Finally
            oEnum = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads one mandate of the current entity through the caller's command and appends its fields
    ''' as flat elements to p_strXml. The command and its connection stay owned by the caller and
    ''' are neither closed nor released here.
    ''' </summary>
    Private Sub m_ViewModMandat(ByRef p_strXml As StringBuilder, ByVal p_strIdMandat As String, ByRef p_oCmd As Command)
        Dim sSql As New StringBuilder("", 1024)
        Dim oRs As Recordset = Nothing
        Dim oElems As Array
        Try
            'Request to find mandate informations
            sSql.Append("SELECT MDTMASTER.IDMANDAT,MDTMASTER.REFERENCE,MDTMASTER.SCHEMASDD,MDTMASTER.PAYE,ENTITE.NOM,MDTMASTER.IDICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)},SIGN_ENT.ADRESSE1,SIGN_ENT.ADRESSE2,SIGN_ENT.ADRESSE3,SIGN_ENT.CODE_POSTAL,SIGN_ENT.VILLE,SIGN_ENT.CODEPAYS,PAYEUR,BENEF.BENEF_LABEL,BENEF.BENEF_ADDRESS,BENEF.BENEF_POST_CODE,BENEF.BENEF_TOWN,BENEF.BENEF_COUNTRY,BENEF.BENEF_BIC_CODE,BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB,")
            sSql.Append("MDTMASTER.PAYEUR_EMAIL,MDTMASTER.RECURRENCE,MDTMASTER.DATE_SIGN,MDTMASTER.DATE_SIGN_WHERE,")
            sSql.Append("MDTMASTER.DATE_MIGR_FLAG,MDTMASTER.DATE_MIGR,MDTMASTER.CNT_NUM_ID,MDTMASTER.CNT_DESC,MDTMASTER.CNT_ID_DEB,")
            sSql.Append("MDTMASTER.CNT_DEB_PAY_FOR_NAME,MDTMASTER.CNT_DEB_PAY_FOR_ID,MDTMASTER.CNT_CREAN_PAY_FOR_NAME,")
            sSql.Append("MDTMASTER.CNT_CREAN_PAY_FOR_ID,MDTMASTER.INFO_CPLT_BACK,MDTMASTER.INFO_CPLT_OTHER,")
            sSql.Append("MDTMASTER.INFO_CPLT_LANG,MDTMASTER.STATUS,MDTMASTER.SOURCE,MDTMASTER.URLGEN,MDTMASTER.PAYEUR_TELEPHONE,")
            sSql.Append("MDTMASTER.REFBEFMIGR")
            sSql.Append(" FROM MDTMASTER")
            sSql.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
            sSql.Append(" LEFT OUTER JOIN SIGN_ENT ON MDTMASTER.PAYE = SIGN_ENT.VPNAME")
            ' All joins are LEFT OUTER, so a mandate without a matching ENTITE, SIGN_ENT, ICS or
            ' BENEF row is still returned, with DBNull in those columns.
            sSql.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
            sSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
            sSql.Append(" WHERE MDTMASTER.VPNAME = '")
            sSql.Append(Entity_Name)
            sSql.Append("' AND MDTMASTER.IDMANDAT = ")
            ' Parsing to Long and formatting back puts only integer text into the SQL. A
            ' non-numeric or out-of-range id throws before execution and is reported as error
            ' 61003.
            sSql.Append(Long.Parse(p_strIdMandat).ToString())

            p_oCmd.CommandText = sSql.ToString()
            sSql.Remove(0, sSql.Length)
            oRs = p_oCmd.Execute()
            'Get the value 
            If Not oRs.EOF Then
                ' Only row 0 of the (field, row) array is read. The id filter together with the
                ' entity name is expected to match at most one mandate.
                oElems = oRs.GetRows()
                oRs.Close()
                oRs = Nothing
                p_strXml.Append("<MDTID>")
                p_strXml.Append(oElems.GetValue(0, 0).ToString())
                p_strXml.Append("</MDTID>")

                p_strXml.Append("<REF><![CDATA[")
                p_strXml.Append(oElems.GetValue(1, 0).ToString().Trim())
                p_strXml.Append("]]></REF>")

                p_strXml.Append("<SCHEMA>")
                p_strXml.Append(oElems.GetValue(2, 0).ToString())
                p_strXml.Append("</SCHEMA>")

                p_strXml.Append("<CREAN><![CDATA[")
                p_strXml.Append(oElems.GetValue(3, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN>")

                p_strXml.Append("<CREAN_LABEL><![CDATA[")
                p_strXml.Append(oElems.GetValue(4, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_LABEL>")

                p_strXml.Append("<ICS>")
                p_strXml.Append(oElems.GetValue(5, 0).ToString())
                p_strXml.Append("</ICS>")

                p_strXml.Append("<ICS_LABEL><![CDATA[")
                p_strXml.Append(oElems.GetValue(6, 0).ToString().Trim())
                p_strXml.Append("]]></ICS_LABEL>")

                p_strXml.Append("<CREAN_ADR1><![CDATA[")
                p_strXml.Append(oElems.GetValue(7, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_ADR1>")

                p_strXml.Append("<CREAN_ADR2><![CDATA[")
                p_strXml.Append(oElems.GetValue(8, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_ADR2>")

                p_strXml.Append("<CREAN_ADR3><![CDATA[")
                p_strXml.Append(oElems.GetValue(9, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_ADR3>")

                p_strXml.Append("<CREAN_CPT><![CDATA[")
                p_strXml.Append(oElems.GetValue(10, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_CPT>")

                p_strXml.Append("<CREAN_CITY><![CDATA[")
                p_strXml.Append(oElems.GetValue(11, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_CITY>")

                p_strXml.Append("<CREAN_CNT><![CDATA[")
                p_strXml.Append(oElems.GetValue(12, 0).ToString().Trim())
                p_strXml.Append("]]></CREAN_CNT>")

                p_strXml.Append("<PAYEUR><![CDATA[")
                p_strXml.Append(oElems.GetValue(13, 0).ToString().Trim())
                p_strXml.Append("]]></PAYEUR>")

                ' Combines the payer code (field 13) and the BENEF label (field 14). Payer "P1"
                ' with label "Label" gives "P1 - Label", and with no BENEF row it gives "P1 - ".
                p_strXml.Append("<PAYEUR_LABEL><![CDATA[")
                p_strXml.Append(oElems.GetValue(13, 0).ToString())
                p_strXml.Append(" - ")
                p_strXml.Append(oElems.GetValue(14, 0).ToString())
                p_strXml.Append("]]></PAYEUR_LABEL>")

                p_strXml.Append("<PAYEUR_NAME><![CDATA[")
                p_strXml.Append(oElems.GetValue(14, 0).ToString())
                p_strXml.Append("]]></PAYEUR_NAME>")

                ' Unlike the creditor fields above, the BENEF address fields are emitted without
                ' Trim, so any padding stored in the database is kept.
                p_strXml.Append("<PAYEUR_ADR1><![CDATA[")
                p_strXml.Append(oElems.GetValue(15, 0).ToString())
                p_strXml.Append("]]></PAYEUR_ADR1>")

                p_strXml.Append("<PAYEUR_CPT><![CDATA[")
                p_strXml.Append(oElems.GetValue(16, 0).ToString())
                p_strXml.Append("]]></PAYEUR_CPT>")

                p_strXml.Append("<PAYEUR_CITY><![CDATA[")
                p_strXml.Append(oElems.GetValue(17, 0).ToString())
                p_strXml.Append("]]></PAYEUR_CITY>")

                p_strXml.Append("<PAYEUR_CNT><![CDATA[")
                p_strXml.Append(oElems.GetValue(18, 0).ToString())
                p_strXml.Append("]]></PAYEUR_CNT>")

                p_strXml.Append("<PAYEUR_BIC_CODE><![CDATA[")
                p_strXml.Append(oElems.GetValue(19, 0).ToString())
                p_strXml.Append("]]></PAYEUR_BIC_CODE>")

                p_strXml.Append("<PAYEUR_BANK_CNT><![CDATA[")
                p_strXml.Append(oElems.GetValue(20, 0).ToString())
                p_strXml.Append("]]></PAYEUR_BANK_CNT>")

                p_strXml.Append("<PAYEUR_IBAN_KEY>")
                ' GetIBANKeyAccount receives the account (field 21), then the bank country (field
                ' 20), then the BIC (field 19). Its result is placed without CDATA, and the
                ' account itself follows in PAYEUR_CPT_CODE.
                p_strXml.Append(Me.GetIBANKeyAccount(oElems.GetValue(21, 0).ToString(),
                                                           oElems.GetValue(20, 0).ToString(),
                                                           oElems.GetValue(19, 0).ToString()))
                p_strXml.Append("</PAYEUR_IBAN_KEY>")

                p_strXml.Append("<PAYEUR_CPT_CODE><![CDATA[")
                p_strXml.Append(oElems.GetValue(21, 0).ToString())
                p_strXml.Append("]]></PAYEUR_CPT_CODE>")

                p_strXml.Append("<PAYEUR_EMAIL><![CDATA[")
                p_strXml.Append(oElems.GetValue(22, 0).ToString())
                p_strXml.Append("]]></PAYEUR_EMAIL>")

                p_strXml.Append("<TYPERECUR>")
                p_strXml.Append(oElems.GetValue(23, 0).ToString())
                p_strXml.Append("</TYPERECUR>")

                p_strXml.Append("<DATESIGN><![CDATA[")
                ' The signing date is converted through its text form, CDate(value.ToString()).
                ' This round trip parses according to the current culture before being reformatted
                ' month-first or day-first.
                If Not (oElems.GetValue(24, 0) Is DBNull.Value) Then
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(oElems.GetValue(24, 0).ToString()).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(oElems.GetValue(24, 0).ToString()).ToString("dd/MM/yyyy"))
                    End If
                End If
                p_strXml.Append("]]></DATESIGN>")

                p_strXml.Append("<DATESIGNWHERE><![CDATA[")
                p_strXml.Append(oElems.GetValue(25, 0).ToString().Trim())
                p_strXml.Append("]]></DATESIGNWHERE>")

                ' DATEMIGROPT holds the raw DATE_MIGR_FLAG. The matching DATEMIGR date after it
                ' stays empty when that column is NULL.
                p_strXml.Append("<DATEMIGROPT>")
                p_strXml.Append(oElems.GetValue(26, 0).ToString())
                p_strXml.Append("</DATEMIGROPT>")

                p_strXml.Append("<DATEMIGR><![CDATA[")
                If Not (oElems.GetValue(27, 0) Is DBNull.Value) Then
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(oElems.GetValue(27, 0).ToString()).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(oElems.GetValue(27, 0).ToString()).ToString("dd/MM/yyyy"))
                    End If
                End If
                p_strXml.Append("]]></DATEMIGR>")

                p_strXml.Append("<CNTNUMID><![CDATA[")
                p_strXml.Append(oElems.GetValue(28, 0).ToString().Trim())
                p_strXml.Append("]]></CNTNUMID>")

                p_strXml.Append("<CNTDESC><![CDATA[")
                p_strXml.Append(oElems.GetValue(29, 0).ToString().Trim())
                p_strXml.Append("]]></CNTDESC>")

                p_strXml.Append("<CNTIDDEB><![CDATA[")
                p_strXml.Append(oElems.GetValue(30, 0).ToString().Trim())
                p_strXml.Append("]]></CNTIDDEB>")

                p_strXml.Append("<CNTDEBPAYFORNAME><![CDATA[")
                p_strXml.Append(oElems.GetValue(31, 0).ToString().Trim())
                p_strXml.Append("]]></CNTDEBPAYFORNAME>")

                p_strXml.Append("<CNTDEBPAYFORID><![CDATA[")
                p_strXml.Append(oElems.GetValue(32, 0).ToString().Trim())
                p_strXml.Append("]]></CNTDEBPAYFORID>")

                p_strXml.Append("<CNTCREANPAYFORNAME><![CDATA[")
                p_strXml.Append(oElems.GetValue(33, 0).ToString().Trim())
                p_strXml.Append("]]></CNTCREANPAYFORNAME>")

                p_strXml.Append("<CNTCREANPAYFORID><![CDATA[")
                p_strXml.Append(oElems.GetValue(34, 0).ToString().Trim())
                p_strXml.Append("]]></CNTCREANPAYFORID>")

                p_strXml.Append("<INFOCPLTBACK><![CDATA[")
                p_strXml.Append(oElems.GetValue(35, 0).ToString().Trim())
                p_strXml.Append("]]></INFOCPLTBACK>")

                p_strXml.Append("<INFOCPLTOTHER><![CDATA[")
                p_strXml.Append(oElems.GetValue(36, 0).ToString().Trim())
                p_strXml.Append("]]></INFOCPLTOTHER>")

                p_strXml.Append("<INFOCPLTLANG><![CDATA[")
                p_strXml.Append(oElems.GetValue(37, 0).ToString().Trim())
                p_strXml.Append("]]></INFOCPLTLANG>")

                ' Status and source are emitted as raw codes under the short tags S and SRC.
                p_strXml.Append("<S>")
                p_strXml.Append(oElems.GetValue(38, 0).ToString())
                p_strXml.Append("</S>")

                p_strXml.Append("<SRC>")
                p_strXml.Append(oElems.GetValue(39, 0).ToString())
                p_strXml.Append("</SRC>")

                p_strXml.Append("<INFOURLDOC><![CDATA[")
                p_strXml.Append(oElems.GetValue(40, 0).ToString())
                p_strXml.Append("]]></INFOURLDOC>")

                p_strXml.Append("<PAYEUR_TELEPHONE><![CDATA[")
                p_strXml.Append(oElems.GetValue(41, 0).ToString())
                p_strXml.Append("]]></PAYEUR_TELEPHONE>")

                p_strXml.Append("<REFOLD><![CDATA[")
                p_strXml.Append(oElems.GetValue(42, 0).ToString())
                p_strXml.Append("]]></REFOLD>")
            Else
                ' When no mandate matches, nothing is appended. The caller receives its builder
                ' unchanged, with no error raised.
                oRs.Close()
                oRs = Nothing
            End If
        Catch exc As Exception
            ' Nothing is passed for the command and connection, with a transaction level of 0, so
            ' FreeDbContext deals only with this method's recordset and leaves the caller's
            ' command and connection alone.
            Dim oCmd As Command = Nothing
            Dim oCnx As Connection = Nothing
            FreeDbContext(oRs, oCmd, oCnx, 0)
            ' Same stack-trace handling as elsewhere, with error code 61003.
            If Not (Me.WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[61003]" + exc.Message + "<!--" + exc.StackTrace + "-->")
            Else
                RaiseComException("[61003]" + exc.Message)
            End If
        Finally
            ' Only the local builder is dropped. A recordset still open after an error has already
            ' gone through FreeDbContext.
            sSql = Nothing
        End Try
    End Sub

#End Region

#End Region

End Class
