Option Strict Off
Option Explicit On
Imports System.Text
Imports ADODB
Imports SERVEROBRLib
Imports System.Web
Imports System.IO
Imports System.Xml.XPath

Partial Public Class ImplMDTE
	Inherits BASE

    ''' <summary>
    ''' Re-creates each MDTMASTER row whose STATUS is not 3 and whose SCHEMASDD is 0 through
    ''' ImplCreate with SCHEMA "1". It then copies the source row into MDTMASTERHST and, when
    ''' Gen_Rpt is set, adds a report item to p_strXml. p_strWere is appended straight after
    ''' "SCHEMASDD = 0 ", so it has to continue that condition, for example with AND. Every
    ''' statement runs on the caller's p_oCmd and nothing is committed here, so any transaction
    ''' stays with the caller.
    ''' </summary>
    Public Sub m_RunBasCoreToB2B(ByRef p_strWere As system.text.StringBuilder, ByRef p_oCmd As adodb.Command, ByRef p_strXml As system.text.StringBuilder)
        Dim l_iIdx As Integer
        Dim l_strSQLQuery As New StringBuilder("", 512)
        Dim l_oRs As Recordset = Nothing
        ' One REQUESTDATA object is reused for every row. The keys added below start empty, CALRUM
        ' and SCHEMA keep the same fixed value for all rows, and the loop overwrites the
        ' row-dependent keys before each ImplCreate call.
        Dim l_oVal As New REQUESTDATA
        Dim l_oMdt As System.Array = Nothing

        Try
            l_oVal.Add("CREAN_NAME", "")
            l_oVal.Add("IDMANDAT", "")
            l_oVal.Add("STATUS", "")
            l_oVal.Add("REF", "")
            l_oVal.Add("CALRUM", "OK")
            l_oVal.Add("SCHEMA", "1")
            l_oVal.Add("CREAN", "")
            l_oVal.Add("ICS", "")
            l_oVal.Add("PAYEUR_NAME", "")
            l_oVal.Add("PAYEUR", "")
            l_oVal.Add("PAYEUR_EMAIL", "")
            l_oVal.Add("DATESIGN", "")
            l_oVal.Add("DATESIGNWHERE", "")
            l_oVal.Add("DATEMIGROPT", "")
            l_oVal.Add("DATEMIGR", "")
            l_oVal.Add("CNTNUMID", "")
            l_oVal.Add("CNTDESC", "")
            l_oVal.Add("CNTIDDEB", "")
            l_oVal.Add("CNTDEBPAYFORNAME", "")
            l_oVal.Add("CNTDEBPAYFORID", "")
            l_oVal.Add("CNTCREANPAYFORNAME", "")
            l_oVal.Add("CNTCREANPAYFORID", "")
            l_oVal.Add("INFOCPLTBACK", "")
            l_oVal.Add("INFOCPLTOTHER", "")
            l_oVal.Add("INFOCPLTLANG", "")
            l_oVal.Add("PAYEUR_CNT", "")
            l_oVal.Add("ICS_LABEL", "")

            ' The loop reads the GetRows array by position, so column order matters: 0 PAYE
            ' through 18 INFO_CPLT_LANG, 19 IDMANDAT, 20 REFERENCE, 21 ENTITE.NOM, 22 BENEF_LABEL,
            ' 23 the four ICS parts joined with the ODBC concat escape, and 24 BENEF_COUNTRY.
            ' Adding or moving a column shifts every index used below.
            l_strSQLQuery.Append("SELECT MDTMASTER.PAYE,MDTMASTER.IDICS,MDTMASTER.PAYEUR,MDTMASTER.PAYEUR_EMAIL,MDTMASTER.RECURRENCE,MDTMASTER.DATE_SIGN,MDTMASTER.DATE_SIGN_WHERE,MDTMASTER.DATE_MIGR_FLAG,MDTMASTER.DATE_MIGR,MDTMASTER.CNT_NUM_ID,MDTMASTER.CNT_DESC,MDTMASTER.CNT_ID_DEB,MDTMASTER.CNT_DEB_PAY_FOR_NAME,MDTMASTER.CNT_DEB_PAY_FOR_ID,MDTMASTER.CNT_CREAN_PAY_FOR_NAME,MDTMASTER.CNT_CREAN_PAY_FOR_ID,MDTMASTER.INFO_CPLT_BACK,MDTMASTER.INFO_CPLT_OTHER,MDTMASTER.INFO_CPLT_LANG,MDTMASTER.IDMANDAT,MDTMASTER.REFERENCE,ENTITE.NOM,BENEF.BENEF_LABEL,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)},BENEF.BENEF_COUNTRY")
            ' The LEFT OUTER JOINs keep mandates that have no matching ENTITE, BENEF or ICS row.
            ' Those columns then come back as NULL, and ToString turns them into "" below.
            l_strSQLQuery.Append(" FROM MDTMASTER LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS WHERE MDTMASTER.STATUS <> 3 AND MDTMASTER.SCHEMASDD = 0 ")
            l_strSQLQuery.Append(p_strWere)

            p_oCmd.CommandText = l_strSQLQuery.ToString()
            ' The builder is emptied right after use so the same buffer can build the INSERT and
            ' UPDATE for each row.
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

            l_oRs = p_oCmd.Execute()
            If Not l_oRs.EOF Then
                ' GetRows returns a two-dimensional array with the field index first and the row
                ' index second, hence GetLength(1) as the row count and GetValue(column, row)
                ' below. The recordset is closed at once because all rows are now in memory and
                ' p_oCmd is reused inside the loop.
                l_oMdt = l_oRs.GetRows()
                l_oRs.Close()
                l_oRs = Nothing

                For l_iIdx = 0 To l_oMdt.GetLength(1) - 1

                    ' DBNull.ToString gives an empty string, so a NULL text column becomes "" here
                    ' without a check. Trim drops leading and trailing spaces.
                    l_oVal("CREAN") = l_oMdt.GetValue(0, l_iIdx).ToString().Trim()
                    l_oVal("ICS") = l_oMdt.GetValue(1, l_iIdx).ToString().Trim()
                    l_oVal("PAYEUR") = l_oMdt.GetValue(2, l_iIdx).ToString().Trim()
                    l_oVal("PAYEUR_EMAIL") = l_oMdt.GetValue(3, l_iIdx).ToString().Trim()
                    l_oVal("TYPERECUR") = l_oMdt.GetValue(4, l_iIdx).ToString().Trim()

                    ' Dates need an explicit DBNull test because CDate of an empty string would
                    ' throw; a NULL date is stored as "".
                    If Not l_oMdt.GetValue(5, l_iIdx) Is System.DBNull.Value Then
                        ' The date goes through its text form and is written again in the thread
                        ' locale's order. With locale 1033, day 5 of month 3 becomes 03/05/yyyy;
                        ' with any other locale it becomes 05/03/yyyy.
                        If GetThreadLocale() = 1033 Then
                            l_oVal("DATESIGN") = CDate(l_oMdt.GetValue(5, l_iIdx).ToString()).ToString("MM/dd/yyyy")
                        Else
                            l_oVal("DATESIGN") = CDate(l_oMdt.GetValue(5, l_iIdx).ToString()).ToString("dd/MM/yyyy")
                        End If
                    Else
                        l_oVal("DATESIGN") = ""
                    End If

                    l_oVal("DATESIGNWHERE") = l_oMdt.GetValue(6, l_iIdx).ToString().Trim()
                    l_oVal("DATEMIGROPT") = l_oMdt.GetValue(7, l_iIdx).ToString().Trim()

                    ' The same NULL and locale handling as the signing date, applied to column 8.
                    If Not l_oMdt.GetValue(8, l_iIdx) Is System.DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            l_oVal("DATEMIGR") = CDate(l_oMdt.GetValue(8, l_iIdx).ToString()).ToString("MM/dd/yyyy")
                        Else
                            l_oVal("DATEMIGR") = CDate(l_oMdt.GetValue(8, l_iIdx).ToString()).ToString("dd/MM/yyyy")
                        End If
                    Else
                        l_oVal("DATEMIGR") = ""
                    End If

                    l_oVal("CNTNUMID") = l_oMdt.GetValue(9, l_iIdx).ToString().Trim()
                    l_oVal("CNTDESC") = l_oMdt.GetValue(10, l_iIdx).ToString().Trim()
                    l_oVal("CNTIDDEB") = l_oMdt.GetValue(11, l_iIdx).ToString().Trim()
                    l_oVal("CNTDEBPAYFORNAME") = l_oMdt.GetValue(12, l_iIdx).ToString().Trim()
                    l_oVal("CNTDEBPAYFORID") = l_oMdt.GetValue(13, l_iIdx).ToString().Trim()
                    l_oVal("CNTCREANPAYFORNAME") = l_oMdt.GetValue(14, l_iIdx).ToString().Trim()
                    l_oVal("CNTCREANPAYFORID") = l_oMdt.GetValue(15, l_iIdx).ToString().Trim()
                    l_oVal("INFOCPLTBACK") = l_oMdt.GetValue(16, l_iIdx).ToString().Trim()
                    l_oVal("INFOCPLTOTHER") = l_oMdt.GetValue(17, l_iIdx).ToString().Trim()
                    l_oVal("INFOCPLTLANG") = l_oMdt.GetValue(18, l_iIdx).ToString().Trim()

                    ' Columns 19 and 20 are not put into l_oVal. IDMANDAT is used only as the key
                    ' of the history copy, and REFERENCE only as the text of the UPDATE below.
                    l_oVal("CREAN_NAME") = l_oMdt.GetValue(21, l_iIdx).ToString().Trim()
                    l_oVal("PAYEUR_NAME") = l_oMdt.GetValue(22, l_iIdx).ToString().Trim()
                    l_oVal("ICS_LABEL") = l_oMdt.GetValue(23, l_iIdx).ToString().Trim()
                    l_oVal("PAYEUR_CNT") = l_oMdt.GetValue(24, l_iIdx).ToString().Trim()

                    ' The INSERT and UPDATE that follow read l_oVal("REF") and l_oVal("IDMANDAT")
                    ' as they stand after this call, so they carry whatever ImplCreate leaves in
                    ' those keys.
                    ImplCreate(l_oVal, False, p_oCmd)

                    ' Copies the source MDTMASTER row, found by its own IDMANDAT (column 19) and
                    ' the current Entity_Name, into MDTMASTERHST. The copy gets ID_ACTION 22, the
                    ' current user names, the current time and l_oVal("REF") as MOTIF_LAST_MODIF.
                    ' Each embedded text has its single quotes doubled, so a value such as it's
                    ' stays inside its literal.
                    l_strSQLQuery.Append("INSERT INTO MDTMASTERHST (REFERENCE,SCHEMASDD,IDICS,PAYE,PAYEUR,PAYEUR_EMAIL,DATE_SIGN,DATE_SIGN_WHERE,RECURRENCE,DATE_MIGR_FLAG,DATE_MIGR,CNT_NUM_ID,CNT_DESC,CNT_ID_DEB,CNT_DEB_PAY_FOR_NAME,CNT_DEB_PAY_FOR_ID,CNT_CREAN_PAY_FOR_NAME,CNT_CREAN_PAY_FOR_ID,INFO_CPLT_BACK,INFO_CPLT_OTHER,INFO_CPLT_LANG,PDF,STATUS,VUNAME,FULLVUNAME,MOTIF_LAST_MODIF,DATE_TIME_CREA,VPNAME,SOURCE,ID_ACTION,IDMANDAT) SELECT REFERENCE,SCHEMASDD,IDICS,PAYE,PAYEUR,PAYEUR_EMAIL,DATE_SIGN,DATE_SIGN_WHERE,RECURRENCE,DATE_MIGR_FLAG,DATE_MIGR,CNT_NUM_ID,CNT_DESC,CNT_ID_DEB,CNT_DEB_PAY_FOR_NAME,CNT_DEB_PAY_FOR_ID,CNT_CREAN_PAY_FOR_NAME,CNT_CREAN_PAY_FOR_ID,INFO_CPLT_BACK,INFO_CPLT_OTHER,INFO_CPLT_LANG,PDF,STATUS,'")
                    l_strSQLQuery.Append(Replace(User_Name, "'", "''"))
                    l_strSQLQuery.Append("',N'")
                    l_strSQLQuery.Append(FullUser_Name.Replace("'", "''"))
                    l_strSQLQuery.Append("',N'")
                    l_strSQLQuery.Append(l_oVal("REF").ToString.Replace("'", "''"))
                    l_strSQLQuery.Append("',{fn now()},VPNAME,SOURCE,22,IDMANDAT FROM MDTMASTER ")
                    l_strSQLQuery.Append(" WHERE MDTMASTER.IDMANDAT = ")
                    l_strSQLQuery.Append(l_oMdt.GetValue(19, l_iIdx))
                    l_strSQLQuery.Append(" AND MDTMASTER.VPNAME = '")
                    l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
                    l_strSQLQuery.Append("' ")

                    p_oCmd.CommandText = l_strSQLQuery.ToString()
                    l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                    ' adExecuteNoRecords tells ADO the statement returns no rows, so no recordset
                    ' is built.
                    p_oCmd.Execute( , , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' Puts the source row's REFERENCE (column 20) into MOTIF_LAST_MODIF of the
                    ' ID_ACTION 21 history rows. These rows are keyed by l_oVal("IDMANDAT") rather
                    ' than column 19, so they belong to the mandate l_oVal names after ImplCreate.
                    l_strSQLQuery.Append("UPDATE MDTMASTERHST SET MOTIF_LAST_MODIF = N'")
                    l_strSQLQuery.Append(l_oMdt.GetValue(20, l_iIdx).ToString.Replace("'", "''"))
                    l_strSQLQuery.Append("' WHERE IDMANDAT = ")
                    l_strSQLQuery.Append(l_oVal("IDMANDAT"))
                    l_strSQLQuery.Append(" AND ID_ACTION = 21")

                    p_oCmd.CommandText = l_strSQLQuery.ToString()
                    l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                    p_oCmd.Execute( , , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' p_strXml is only appended to, so the caller supplies the enclosing root
                    ' element.
                    If Gen_Rpt = True Then
                        m_GenRptBasCoreToB2B(l_oVal, p_strXml)
                    End If
                Next l_iIdx
            Else
                ' With no rows, the recordset is closed here as well.
                l_oRs.Close()
                l_oRs = Nothing
            End If

        Catch l_oErr As Exception
            ' Only the recordset is handed over. The command and connection belong to the caller,
            ' so they are passed as Nothing with a transaction level of 0.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            ' Only the first error to reach a handler adds its stack trace inside an <!-- -->
            ' comment. Once WriteStackTrace is True, later ones carry the message alone, such as
            ' this same error caught again by an outer method. The flag is not reset in this code.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61036]" & l_oErr.Message & "<!--" & l_oErr.StackTrace & "-->")
            Else
                RaiseComException("[61036]" & l_oErr.Message)
            End If
        Finally
            l_strSQLQuery = Nothing
            l_oVal = Nothing
            ' Clears every element of the row array before the reference is dropped.
            If Not l_oMdt Is Nothing Then
                System.Array.Clear(l_oMdt, 0, l_oMdt.Length)
                l_oMdt = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends one &lt;item&gt; per re-created mandate. ref, crean and deb go inside CDATA so
    ''' characters such as &amp; or &lt; need no escaping, while STATUS goes bare into &lt;s&gt;.
    ''' For example, PAYEUR "D1" and PAYEUR_NAME "Name" give &lt;deb&gt;&lt;![CDATA[D1 -
    ''' Name]]&gt;&lt;/deb&gt;.
    ''' </summary>
    Private Sub m_GenRptBasCoreToB2B(ByRef p_oVal As REQUESTDATA, ByRef p_strXml As system.text.StringBuilder)
        Try
            p_strXml.Append("<item>")
            p_strXml.Append("<ref><![CDATA[")
            p_strXml.Append(p_oVal("REF"))
            p_strXml.Append("]]></ref>")
            p_strXml.Append("<crean><![CDATA[")
            p_strXml.Append(p_oVal("CREAN_NAME"))
            p_strXml.Append("]]></crean>")
            p_strXml.Append("<deb><![CDATA[")
            p_strXml.Append(p_oVal("PAYEUR"))
            p_strXml.Append(" - ")
            p_strXml.Append(p_oVal("PAYEUR_NAME"))
            p_strXml.Append("]]></deb>")
            p_strXml.Append("<s>")
            p_strXml.Append(p_oVal("STATUS"))
            p_strXml.Append("</s>")
            p_strXml.Append("</item>")
        Catch ex As Exception
            ' Errors here carry code [61037] and follow the same once-only stack trace rule.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61037]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61037]" & ex.Message)
            End If
        End Try
    End Sub

	'**
	' Description: Start the digital signature import transaction
	' Date: 04/10/2008
	' Parameters: 
    '       [in]    p_strRptRejectFile:	path to the xml report file for rejected record
    '       [in]    p_strRptSuccessFile:path to the xml report file for accepted record
    '       [out]   p_iNbOfMod:     number of mandates signed
    '       [out]   p_iNbOfRej:     number of mandates not signed
    '       [in]    p_strXmlFile:   path to the xml mandat input file
    ' Return values:
    '       [Boolean]       True    :   on error
    '                       False   :   on success 
	'**
    Public Function ImplImportSign(ByVal p_strRptRejectFile As String, _
                                    ByVal p_strRptSuccessFile As String, _
                                    ByRef p_iNbOfMod As Integer, _
                                    ByRef p_iNbOfRej As Integer, _
                                    ByVal p_strXmlFile As String) As Boolean
        ' l_oXmlInFile receives the reject report and l_oXmlSuccessFile the success report; both
        ' stay open for the whole import.
        Dim l_oXmlInFile As System.IO.StreamWriter = Nothing
        Dim l_oXmlSuccessFile As System.IO.StreamWriter = Nothing
        ' Despite its name, this builder holds the small XML document wrapped around each mandate;
        ' 8192 is only its starting capacity.
        Dim l_strSQLQuery As New System.Text.StringBuilder("", 8192)
        Dim l_tabDest As Object = Nothing
        Dim l_iImpMode As Integer
        Dim l_iRecCnt As Integer
        Dim l_oDoc As FastXmlFile = Nothing
        Dim l_oXP As XPathNavigator = Nothing
        Dim l_oReader As MemoryStream = Nothing
        Dim l_enc As New System.Text.UTF8Encoding
        Dim l_oCn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As Recordset = Nothing
        Dim l_bExecStat As Boolean
        ' These three tables are reused for every mandate: values by key, the type of each key
        ' (filled only on the first mandate), and a table filled through m_GetOptImp and read by
        ' m_RecordSignMandat.
        Dim l_HashMandatValue As New Hashtable(50)
        Dim l_HashMandatType As New Hashtable(50)
        Dim l_HashIdMandatType As New Hashtable(50)
        Dim l_bIsInGlobalMode As Boolean = False
        Dim l_iTrans As Integer = 0

        ImplImportSign = True
        Try
            l_iImpMode = 0

            ' CreateText overwrites existing report files. AutoFlush writes each line out at once,
            ' so a report holds every mandate handled before a stop.
            l_oXmlInFile = System.IO.File.CreateText(p_strRptRejectFile)
            l_oXmlSuccessFile = System.IO.File.CreateText(p_strRptSuccessFile)

            l_oXmlInFile.AutoFlush = True
            l_oXmlSuccessFile.AutoFlush = True

            ' Both reports open with the XML declaration and <root>. The matching </root> is
            ' written only on the normal path after the loop.
            l_oXmlInFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            l_oXmlSuccessFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")

            ' FastXmlFile hands out the input one mandate element at a time.
            ' FirstXMLValue("mandate") gives the first, NextXMLValue each following one, and the
            ' loop ends when the value reads as empty text.
            l_oDoc = New FastXmlFile
            l_oDoc.SetDoc(p_strXmlFile)
            l_tabDest = l_oDoc.FirstXMLValue("mandate")

            ' The cursor location is set before Open, so recordsets on this connection use
            ' client-side cursors. The command is bound only after InitConnection.
            InitCommand(l_oCmd, True)
            l_oCn.CursorLocation = CursorLocationEnum.adUseClient
            l_oCn.Open(Dsn_Fi)
            InitConnection(l_oCn)
            l_oCmd.ActiveConnection = l_oCn

            ' Without MASTERMDTE access for the entity, RaiseComException is called before any
            ' mandate is read.
            If MyBase.IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' IMPMODE stays 0 when the entity has no MDTEMODEIMP row; only the value 1 changes the
            ' behaviour below.
            l_oCmd.CommandText = "SELECT IMPMODE FROM MDTEMODEIMP WHERE VPNAME = '" & Replace(Entity_Name, "'", "''") & "' "
            l_oRs = l_oCmd.Execute
            If l_oRs.EOF = False Then l_iImpMode = CInt(l_oRs.Fields("IMPMODE").Value)
            l_oRs.Close()
            l_oRs = Nothing

            ' Mode 1 is all-or-nothing: one transaction covers the whole file, and the success
            ' report is marked with <modeglobal/>. Any other value gives each mandate its own
            ' transaction.
            If l_iImpMode = 1 Then
                l_iTrans = l_oCn.BeginTrans()
                l_oXmlSuccessFile.WriteLine("<modeglobal/>")
            End If

            ' l_iRecCnt numbers mandates from 1 in file order and goes to both reports, so the
            ' third mandate element is reported as record 3 whether it passed or failed. The two
            ' counters start at 0 and are updated by the called methods.
            l_iRecCnt = 1
            p_iNbOfMod = 0
            p_iNbOfRej = 0
            l_oDoc.XMLHeader().ToString()

            While Not l_tabDest.ToString = ""
                ' In per-mandate mode, each mandate opens its own transaction, which the commit or
                ' rollback below ends.
                If l_iImpMode <> 1 Then
                    l_iTrans = l_oCn.BeginTrans()
                End If
                ' l_bExecStat starts False for each mandate; the mandate counts as accepted only
                ' if it reads True after m_RecordSignMandat.
                l_bExecStat = False
                ' Each fragment is wrapped in a <signed_mandate_list> root so the absolute XPath
                ' paths in m_GetSignMandatValue, such as //signed_mandate_list/mandate/key/rum,
                ' resolve against this mandate alone.
                l_strSQLQuery.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                l_strSQLQuery.Append("<signed_mandate_list>")
                l_strSQLQuery.Append(l_tabDest.ToString)
                l_strSQLQuery.Append("</signed_mandate_list>")

                ' The text is encoded as UTF-8 to match its declaration and read into an
                ' XPathDocument through a MemoryStream.
                l_oReader = New MemoryStream(l_enc.GetBytes(l_strSQLQuery.ToString), True)
                l_oXP = (New XPathDocument(l_oReader)).CreateNavigator
                Try
                    ' Get the value into the hash table
                    m_GetSignMandatValue(l_HashMandatValue, l_oXP, l_HashMandatType)
                    ' Get the option for data to imports
                    m_GetOptImp(l_oCmd, l_HashMandatValue, l_HashIdMandatType)
                    ' record Mandat data
                    m_RecordSignMandat(l_oCmd, l_oXmlInFile, l_bExecStat, l_iRecCnt, l_HashMandatValue, l_HashMandatType, p_iNbOfRej, p_iNbOfMod, l_HashIdMandatType)

                    ' An accepted mandate is committed at once in per-mandate mode and then
                    ' written to the success report; in mode 1 the commit waits until the loop
                    ' ends.
                    If l_bExecStat = True Then
                        If l_iImpMode <> 1 Then l_oCn.CommitTrans()
                        m_GenXmlRptSignMandatSuccess(l_HashMandatValue, l_oXmlSuccessFile, l_iRecCnt)
                    Else
                        ' A mandate that is not accepted: per-mandate mode rolls back only this
                        ' mandate and goes on. Mode 1 rolls back the whole file, resets p_iNbOfMod
                        ' to 0 since nothing is kept, and sets l_bIsInGlobalMode so the final
                        ' commit is skipped.
                        If l_iImpMode <> 1 Then l_oCn.RollbackTrans()
                        If l_iImpMode = 1 Then
                            p_iNbOfMod = 0
                            l_oCn.RollbackTrans()
                            l_bIsInGlobalMode = True
                            Exit While
                        End If
                    End If

                Catch ex As Exception 'when an error occurs RollbackTrans
                    ' An exception from any of the three steps is written as a reject with
                    ' IDS_ERREUR_DE_R and its message; p_iNbOfRej is passed along with it.
                    Try
                        m_SignMandatRptRej(l_oXP, l_oXmlInFile, l_iRecCnt, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                    Catch ex2 As Exception
                        ' we have an error but we don't write a stack trace as it contains the whole mandat XML
                        MyBase.WriteEventLog("MANDATE", ex.Message, 2)
                    End Try

                    ' The rollback rule for a failed record applies here too: only this mandate,
                    ' or the whole import in mode 1.
                    If l_iImpMode <> 1 Then l_oCn.RollbackTrans()

                    If l_iImpMode = 1 Then
                        p_iNbOfMod = 0
                        l_oCn.RollbackTrans()
                        l_bIsInGlobalMode = True
                        Exit While ' if the global import mode is activate and an error occur then exit the while
                    End If
                End Try
                ' Reached only when the loop goes on, since both mode 1 failure paths leave
                ' through Exit While. It releases the per-mandate objects and fetches the next
                ' fragment.
                l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

                l_tabDest = Nothing
                l_oReader.Dispose()
                l_oReader = Nothing
                l_oXP = Nothing
                l_tabDest = l_oDoc.NextXMLValue()
                l_iRecCnt = l_iRecCnt + 1
            End While

            ' Both reports are closed with </root> even after a mode 1 failure, so the files are
            ' complete XML when nothing was committed.
            l_oXmlSuccessFile.WriteLine("</root>")
            l_oXmlInFile.WriteLine("</root>")
            l_oXmlInFile.Close()
            l_oXmlInFile.Dispose()
            l_oXmlSuccessFile.Close()
            l_oXmlSuccessFile.Dispose()

            ' In mode 1, the single transaction is committed only if no mandate failed.
            If l_iImpMode = 1 Then
                If Not l_bIsInGlobalMode Then l_oCn.CommitTrans()
            End If

            l_oCmd = Nothing

            l_oCn.Close()
            l_oCn = Nothing

            ' False means success; an error leaves the True set at the start.
            ImplImportSign = False
        Catch ex As Exception
            ' An error outside the per-mandate handler frees the recordset, command and
            ' connection. It passes l_iTrans, the nesting level returned by the last BeginTrans.
            FreeDbContext(l_oRs, l_oCmd, l_oCn, l_iTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61038]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61038]" & ex.Message)
            End If
        Finally
            ' The writers are disposed again here in case an error left them open.
            If Not l_oXmlInFile Is Nothing Then l_oXmlInFile.Dispose() : l_oXmlInFile = Nothing
            If Not l_oXmlSuccessFile Is Nothing Then l_oXmlSuccessFile.Dispose() : l_oXmlSuccessFile = Nothing

            l_HashMandatValue = Nothing
            l_HashMandatType = Nothing
            l_HashIdMandatType = Nothing
            l_tabDest = Nothing
            l_strSQLQuery = Nothing
            l_oDoc = Nothing
            l_oXP = Nothing
            l_oReader = Nothing
            l_enc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the shared tables from the current mandate document. On the first call the value table
    ''' is empty, so every key is created with Hashtable.Add, which would throw on a key already
    ''' present, and each key's type (STRING, DATE or INTEGER) is recorded once. Later calls take
    ''' the other branch, which overwrites the same keys by index, passes True instead of False to
    ''' SetTagValue, and leaves the type table unchanged.
    ''' </summary>
    Private Sub m_GetSignMandatValue(ByRef p_oHashMandatValue As Collections.Hashtable, _
                                        ByRef p_objXmlDoc As XPathNavigator, _
                                        ByRef p_oHashMandatType As Hashtable)
        Try
            ' On a later mandate, IDMANDAT, IDICS and STATUS are reset to "" so values from the
            ' previous mandate do not carry over.
            If p_oHashMandatValue.Count > 0 Then
                p_oHashMandatValue("IDMANDAT") = ""
                p_oHashMandatValue("IDICS") = ""
                p_oHashMandatValue("STATUS") = ""
                ' creditor
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CREAN", "//signed_mandate_list/mandate/key/ics/creditor", p_objXmlDoc, True)
                ' country code
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/COUNTRY", "//signed_mandate_list/mandate/key/ics/country", p_objXmlDoc, True)
                ' key
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/KEYCTRL", "//signed_mandate_list/mandate/key/ics/key", p_objXmlDoc, True)
                ' business code
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CODE", "//signed_mandate_list/mandate/key/ics/business_code", p_objXmlDoc, True)
                ' id creditor
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//signed_mandate_list/mandate/key/ics/id_ics", p_objXmlDoc, True)
                ' reference
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//signed_mandate_list/mandate/key/rum", p_objXmlDoc, True)

                ' The plain keys repeat the KEY/ values just read, so both forms hold the same
                ' text for the current mandate.
                p_oHashMandatValue("CREAN") = p_oHashMandatValue("KEY/CREAN")
                p_oHashMandatValue("COUNTRY") = p_oHashMandatValue("KEY/COUNTRY")
                p_oHashMandatValue("KEYCTRL") = p_oHashMandatValue("KEY/KEYCTRL")
                p_oHashMandatValue("CODE") = p_oHashMandatValue("KEY/CODE")
                p_oHashMandatValue("IDCREAN") = p_oHashMandatValue("KEY/IDCREAN")
                p_oHashMandatValue("REFERENCE") = p_oHashMandatValue("KEY/REFERENCE")

                MyBase.SetTagValue(p_oHashMandatValue, "URLGEN", "//signed_mandate_list/mandate/data/urlsignedpdf", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//signed_mandate_list/mandate/data/datesign", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN_WHERE", "//signed_mandate_list/mandate/data/placesign", p_objXmlDoc, True)
            Else
                ' create
                ' creditor
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CREAN", "//signed_mandate_list/mandate/key/ics/creditor", p_objXmlDoc, False)
                ' Each key's type is added right next to its first value.
                p_oHashMandatType.Add("KEY/CREAN", "STRING")
                ' country
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/COUNTRY", "//signed_mandate_list/mandate/key/ics/country", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/COUNTRY", "STRING")
                ' key
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/KEYCTRL", "//signed_mandate_list/mandate/key/ics/key", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/KEYCTRL", "STRING")
                ' business_code
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/CODE", "//signed_mandate_list/mandate/key/ics/business_code", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/CODE", "STRING")
                ' id_ics
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//signed_mandate_list/mandate/key/ics/id_ics", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/IDCREAN", "STRING")
                'rum
                MyBase.SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//signed_mandate_list/mandate/key/rum", p_objXmlDoc, False)
                p_oHashMandatType.Add("KEY/REFERENCE", "STRING")
                'code ics
                p_oHashMandatValue.Add("CREAN", p_oHashMandatValue("KEY/CREAN"))
                p_oHashMandatType.Add("CREAN", "STRING")
                p_oHashMandatValue.Add("COUNTRY", p_oHashMandatValue("KEY/COUNTRY"))
                p_oHashMandatType.Add("COUNTRY", "STRING")
                p_oHashMandatValue.Add("KEYCTRL", p_oHashMandatValue("KEY/KEYCTRL"))
                p_oHashMandatType.Add("KEYCTRL", "STRING")
                p_oHashMandatValue.Add("CODE", p_oHashMandatValue("KEY/CODE"))
                p_oHashMandatType.Add("CODE", "STRING")
                p_oHashMandatValue.Add("IDCREAN", p_oHashMandatValue("KEY/IDCREAN"))
                p_oHashMandatType.Add("IDCREAN", "STRING")
                'rum
                p_oHashMandatValue.Add("REFERENCE", p_oHashMandatValue("KEY/REFERENCE"))
                p_oHashMandatType.Add("REFERENCE", "STRING")
                'pdf URL
                MyBase.SetTagValue(p_oHashMandatValue, "URLGEN", "//signed_mandate_list/mandate/data/urlsignedpdf", p_objXmlDoc, False)
                p_oHashMandatType.Add("URLGEN", "STRING")
                'upd date sign
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//signed_mandate_list/mandate/data/datesign", p_objXmlDoc, False)
                ' DATE_SIGN is the only key typed DATE.
                p_oHashMandatType.Add("DATE_SIGN", "DATE")
                'upd place sign
                MyBase.SetTagValue(p_oHashMandatValue, "DATE_SIGN_WHERE", "//signed_mandate_list/mandate/data/placesign", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_SIGN_WHERE", "STRING")
                'add idmandat
                p_oHashMandatValue.Add("IDMANDAT", "")
                ' IDMANDAT, IDICS and STATUS start empty and are typed INTEGER; nothing is read
                ' from the XML for them here.
                p_oHashMandatType.Add("IDMANDAT", "INTEGER")
                'add idics
                p_oHashMandatValue.Add("IDICS", "")
                p_oHashMandatType.Add("IDICS", "INTEGER")
                'add status
                p_oHashMandatValue.Add("STATUS", "")
                p_oHashMandatType.Add("STATUS", "INTEGER")
            End If

        Catch ex As Exception
            ' Errors here carry code [61039] under the same once-only stack trace rule.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61039]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61039]" & ex.Message)
            End If
        End Try
    End Sub

End Class
