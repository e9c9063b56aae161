Imports ADODB
Imports System.Web
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Xml.XPath
Imports COMMONPAY
Imports System.Text.RegularExpressions


Partial Public Class ImplMDTE
    Inherits BASE

#Region "Search Hst Mandat"

    ''' ****************************************************************************************************
    ''' FunctionName : ImplHst()
    ''' Date : 19/07/2004
    ''' Purpose : Implement the search for mandate's history from the Fichier Maitre et retrieve
    '''           the primary information of the mandate
    ''' Inputs :    ByVal a_strIdMandat: Id for the mandate
    ''' Outputs : ByVal a_strPageNumber: number for the current page
    '''           ByVal a_strPageSize: size for the page     
    '''           Return the mandate's history whitch is XML
    ''' *****************************************************************************************************
    Public Function ImplHst(p_strIdMandat As String, p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "", Optional p_NbRefAll As String = "") As String

        ' variables defined
        Dim l_strSQL As New Text.StringBuilder("", 4096)
        ' Reads every history row of one mandate within the current entity, newest IDMANDATHST
        ' first, and keeps one page of them. It returns XML made of a fixed pagination block
        ' followed by an hstmdt element holding one row element per history entry.
        Dim l_strSelect As New Text.StringBuilder("", 1024)
        Dim l_objConnection As Connection = New Connection
        Dim l_objCommand As Command = New Command
        Dim l_objRecordset As Recordset = Nothing
        Dim l_rawsMandate As Array
        Dim l_iCompt As Integer

        Dim l_strResult As String = ""

        Try
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 
            '              Custom Code Begin
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 

            'Init command
            InitCommand(l_objCommand, True)

            'Open the connection
            l_objConnection.CursorLocation = CursorLocationEnum.adUseClient
            ' A client-side cursor lets the recordset support Move and GetRows over its whole
            ' result.
            l_objConnection.Open(Dsn_Fi)
            'Init connection 
            InitConnection(l_objConnection)
            l_objCommand.ActiveConnection = l_objConnection
            'Access check on master mandate
            If Not IsMdtAccess(Entity_Name, l_objCommand, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' constitution of the requests to obtain all the history mandate

            l_strSelect.Append("SELECT MDTMASTERHST.REFERENCE,ENTITE.NOM,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)},MDTMASTERHST.PAYEUR,MDTMASTERHST.DATE_TIME_CREA,MDTMASTERHST.FULLVUNAME,MDTMASTERHST.STATUS,MDTBENEF.BENEF_LABEL,")
            ' Benef fields list for tooltip
            l_strSelect.Append("MDTBENEF.BENEF_COUNTRY,MDTBENEF.BENEF_BANK_NAME,")
            ' The column order of this SELECT fixes the GetRows indexes read below. Index 0 is the
            ' reference, 2 the ICS parts joined by nested {fn concat}, 7 the label, 8 to 15 the
            ' tooltip fields, 16 the motive, 17 the action, 18 the history id and 19 the reference
            ' before migration.
            l_strSelect.Append("MDTBENEF.BENEF_BANK_COUNTRY,MDTBENEF.BENEF_BIC_CODE,")
            l_strSelect.Append("MDTBENEF.BENEF_RIB_TYPE,MDTBENEF.BENEF_TOWN,")
            l_strSelect.Append("MDTBENEF.BENEF_BANK_TOWN,MDTBENEF.BENEF_RIB,MDTMASTERHST.MOTIF_LAST_MODIF,MDTMASTERHST.ID_ACTION,MDTMASTERHST.IDMANDATHST,MDTMASTERHST.REFBEFMIGR")
            l_strSelect.Append(" FROM MDTMASTERHST")
            ' Outer joins keep a history row even when no entity, beneficiary or ICS row matches;
            ' the missing values come back as DBNull and print as empty text.
            l_strSelect.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTERHST.PAYE = ENTITE.VPNAME")
            ' The beneficiary is matched on the same history id, on a name equal to the payer and
            ' on the entity, so each history row pairs with the beneficiary stored for that
            ' version.
            l_strSelect.Append(" LEFT OUTER JOIN MDTBENEF ON MDTBENEF.IDMANDATHST = MDTMASTERHST.IDMANDATHST AND MDTBENEF.BENEF_NAME = MDTMASTERHST.PAYEUR AND MDTBENEF.VPNAME = MDTMASTERHST.VPNAME")
            l_strSelect.Append(" LEFT OUTER JOIN ICS ON ICS.IDICS = MDTMASTERHST.IDICS ")

            l_strSelect.Append(" WHERE MDTMASTERHST.VPNAME = '")
            l_strSelect.Append(Entity_Name)
            l_strSelect.Append("' AND MDTMASTERHST.IDMANDAT = ")
            ' Parsing the id as a Long with the invariant culture rejects non-numeric input before
            ' it reaches the SQL.
            l_strSelect.Append(Long.Parse(p_strIdMandat, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            l_strSelect.Append(" ORDER BY MDTMASTERHST.IDMANDATHST DESC")

            'Return the values of the pagination
            l_strSQL.Append("<pagination><pagesize>1</pagesize><numelmt>1</numelmt><maxpages>1</maxpages><currentpage>1</currentpage><prepage>1</prepage><nextpage>2</nextpage></pagination>")

            ' initialization of the property CommandText of the object Command
            l_objCommand.CommandText = l_strSelect.ToString
            ' The pagination block written before this is a fixed literal (page size 1, page 1,
            ' next page 2) and does not reflect p_strCurrentPage or p_strPageSize.
            l_strSelect.Remove(0, l_strSelect.Length)

            '-------------------------------------------------------
            'Call build XML to Build XML result 
            '-------------------------------------------------------
            l_objRecordset = l_objCommand.Execute(, , ExecuteOptionEnum.adOptionUnspecified)

            ' The id attribute echoes p_strIdMandat as received, not the parsed value.
            l_strSQL.Append("<hstmdt id=""")
            l_strSQL.Append(p_strIdMandat)
            l_strSQL.Append(""">")

            With l_objRecordset
                If Not .EOF Then
                    If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                        ' Skips (page - 1) * size rows, then takes at most size rows. Page 3 with
                        ' size 20 skips 40 and returns rows 41 to 60, or fewer near the end. Both
                        ' strings must convert with CInt; an empty page number starts from the
                        ' first row.
                        .Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                        l_rawsMandate = .GetRows(CInt(p_strPageSize))
                    Else
                        l_rawsMandate = .GetRows(CInt(p_strPageSize))
                    End If


                    ' The recordset is closed once its rows are copied, so the loop works only on
                    ' the array.
                    .Close() : l_objRecordset = Nothing

                    ' GetRows returns a field-by-row array, so dimension 1 counts the rows and
                    ' GetValue(field, row) reads one cell.
                    For l_iCompt = 0 To l_rawsMandate.GetLength(1) - 1
                        l_strSQL.Append("<row>")
                        ' CDATA sections let free text such as names hold markup characters
                        ' without breaking the XML.
                        l_strSQL.Append("<ref><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(0, l_iCompt).ToString)
                        l_strSQL.Append("]]></ref>")
                        l_strSQL.Append("<paye><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(1, l_iCompt).ToString)
                        l_strSQL.Append("]]></paye>")
                        l_strSQL.Append("<idcrean><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(2, l_iCompt).ToString)
                        l_strSQL.Append("]]></idcrean>")
                        l_strSQL.Append("<payeur><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(3, l_iCompt).ToString)
                        l_strSQL.Append("]]></payeur>")
                        l_strSQL.Append("<datecrea>")
                        ' &H409 is the en-US locale: dates print month first there and day first
                        ' otherwise.
                        If GetThreadLocale() = &H409 Then   'en-us
                            l_strSQL.Append(CDate(l_rawsMandate.GetValue(4, l_iCompt)).ToString("MM/dd/yyyy HH:mm:ss"))
                        Else                             '"fr"
                            l_strSQL.Append(CDate(l_rawsMandate.GetValue(4, l_iCompt)).ToString("dd/MM/yyyy HH:mm:ss"))
                        End If
                        l_strSQL.Append("</datecrea>")
                        l_strSQL.Append("<user><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(5, l_iCompt).ToString)
                        l_strSQL.Append("]]></user>")
                        l_strSQL.Append("<status>")
                        l_strSQL.Append(l_rawsMandate.GetValue(6, l_iCompt).ToString)
                        l_strSQL.Append("</status>")
                        l_strSQL.Append("<benef_label><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(7, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_label>")

                        'Benef fields for tooltip
                        l_strSQL.Append("<FormatToolTipPay>")
                        l_strSQL.Append("<benef_country><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(8, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_country>")
                        l_strSQL.Append("<benef_bank_name><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(9, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_bank_name>")
                        l_strSQL.Append("<benef_bank_country><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(10, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_bank_country>")
                        l_strSQL.Append("<benef_bic_code><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(11, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_bic_code>")
                        l_strSQL.Append("<benef_rib_type>")
                        l_strSQL.Append(l_rawsMandate.GetValue(12, l_iCompt).ToString)
                        l_strSQL.Append("</benef_rib_type>")
                        l_strSQL.Append("<benef_town><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(13, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_town>")
                        l_strSQL.Append("<benef_bank_town><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(14, l_iCompt).ToString)
                        l_strSQL.Append("]]></benef_bank_town>")
                        l_strSQL.Append("<benef_rib><![CDATA[")
                        ' The displayed RIB is the bank country (column 10), then the key that
                        ' GetIBANKeyAccount returns from the RIB, bank country and BIC, then the
                        ' RIB itself.
                        l_strSQL.Append(l_rawsMandate.GetValue(10, l_iCompt).ToString) 'Country
                        l_strSQL.Append(GetIBANKeyAccount(l_rawsMandate.GetValue(15, l_iCompt).ToString, l_rawsMandate.GetValue(10, l_iCompt).ToString, l_rawsMandate.GetValue(11, l_iCompt).ToString)) 'KeyAccount
                        l_strSQL.Append(l_rawsMandate.GetValue(15, l_iCompt).ToString) 'FieldValue
                        l_strSQL.Append("]]></benef_rib>")
                        l_strSQL.Append("</FormatToolTipPay>")

                        l_strSQL.Append("<m><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(16, l_iCompt).ToString)
                        l_strSQL.Append("]]></m>")
                        l_strSQL.Append("<a>")
                        l_strSQL.Append(l_rawsMandate.GetValue(17, l_iCompt).ToString)
                        l_strSQL.Append("</a>")
                        l_strSQL.Append("<idhst>")
                        l_strSQL.Append(l_rawsMandate.GetValue(18, l_iCompt).ToString)
                        l_strSQL.Append("</idhst>")
                        l_strSQL.Append("<oldref><![CDATA[")
                        l_strSQL.Append(l_rawsMandate.GetValue(19, l_iCompt).ToString)
                        l_strSQL.Append("]]></oldref>")
                        l_strSQL.Append("</row>")
                    Next
                Else
                    ' With no history rows, the result holds only an empty hstmdt element after
                    ' the pagination block.
                    l_objRecordset = Nothing
                End If
            End With

            l_strSQL.Append("</hstmdt>")
            l_objCommand = Nothing
            l_objConnection.Close()
            l_objConnection = Nothing

            l_strResult = l_strSQL.ToString

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 
            '              Custom Code End 
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 

        Catch e As Exception
            ' Transaction level 0 is passed because this read opens no transaction; error code
            ' 61010 marks history failures.
            Call FreeDbContext(l_objRecordset, l_objCommand, l_objConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61010]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61010]" + e.Message)
            End If
        Finally
            l_strSelect = Nothing
        End Try

        Return l_strResult
    End Function

#End Region

#Region "Method to delete a collect of mandat exists in master mandat"
    ''' ***********************************************************************************
    ''' FunctionName : ImplDelMasse()
    ''' Date : 18/10/2004
    ''' Purpose : Implement the method Delete a collect of mandat by status exists in
    '''           Master mandat 
    '''           
    '''           
    ''' Inputs :   ByVal p_oValues as requestData array of values
    '''
    ''' Outputs : p_lngRecAffected : Number of rec. affected
    '''           Return True if the deleted operation is well executed
    ''' ************************************************************************************
    Public Function ImplDelMasse(ByRef p_oValues As REQUESTDATA, Optional ByRef p_lngRecAffected As Long = 0) As Boolean
        ' variables defined
        Dim l_strSQL As New Text.StringBuilder("", 1024)
        ' Deletes a selection of status-3 mandates of the current entity inside one transaction
        ' and sums the deleted row counts into p_lngRecAffected. When NB_REF_ALL is "ALL", the ids
        ' come from the decoded list NB_REF_RQ minus l_IDMANDAT_NOT_TO_DO. Otherwise they come
        ' from the key=value entries of l_tabRecords and are deleted in batches.
        Dim l_NB_REF As String = ""
        Dim l_NB_REF_RMV As String = ""
        Dim l_NB_REF_ALL As String = ""
        Dim l_NB_REF_RQ As String = ""
        ' A comma-separated id list. In the ALL branch it holds ids to exclude; in the other
        ' branch it collects the ids of the current batch to delete.
        Dim l_IDMANDAT_NOT_TO_DO As New Text.StringBuilder("", 2048)
        Dim l_tabRecords() As String = Nothing
        Dim l_objConnection As Connection = New Connection
        Dim l_objCommand As Command = New Command
        Dim l_i As Integer, l_pos As Integer
        Dim l_lngRecAff As Object = Nothing
        Dim l_nTrans As Integer = 0

        ' The result is set to True on entry and becomes False only at the end of the Try, after
        ' the commit and close.
        ImplDelMasse = True

        Try
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 
            '              Custom Code Begin 
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 
            p_lngRecAffected = 0

            'Init command
            InitCommand(l_objCommand, True)

            'Open the connection
            l_objConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_objConnection.Open(Dsn_Fi)
            'Init connection 
            InitConnection(l_objConnection)
            l_objCommand.ActiveConnection = l_objConnection
            'Access check on master mandate
            If Not IsMdtAccess(Entity_Name, l_objCommand, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            If Not p_oValues.Item("NB_REF") Is Nothing Then
                l_NB_REF = p_oValues.Item("NB_REF").ToString
            End If

            If Not p_oValues.Item("NB_REF_RMV") Is Nothing Then
                l_NB_REF_RMV = p_oValues.Item("NB_REF_RMV").ToString
            End If

            If Not p_oValues.Item("NB_REF_ALL") Is Nothing Then
                l_NB_REF_ALL = p_oValues.Item("NB_REF_ALL").ToString
            End If

            If Not p_oValues.Item("NB_REF_RQ") Is Nothing Then
                ' NB_REF_RQ arrives Base64-encoded and is decoded here. It is placed inside an IN
                ' (...) list below, so it must decode to a comma-separated list of ids.
                l_NB_REF_RQ = Me.Base64ToTxtEnc(p_oValues.Item("NB_REF_RQ").ToString)
            End If

            'Call base function of operations 
            Call goAsyncMode(l_NB_REF_ALL, l_NB_REF_RQ, l_NB_REF_RMV, l_NB_REF, l_IDMANDAT_NOT_TO_DO, l_tabRecords, l_objCommand, "MDTMASTER", "MDTMASTER.IDMANDAT", "", False)


            'Begin of transaction
            l_nTrans = l_objConnection.BeginTrans()

            ' The transaction begins only after goAsyncMode, so that call's work is not part of
            ' it. The comparison with "ALL" is exact and case-sensitive.
            If String.Compare(l_NB_REF_ALL, "ALL") = 0 Then 'Delete by status when "Select All" 
                ' With ALL selected but an empty search list, nothing is deleted and
                ' p_lngRecAffected stays 0.
                If Not String.IsNullOrEmpty(l_NB_REF_RQ) Then 'Delete by status according to the criteria status research 
                    'Request of deleted record to the master mandat whose status is equal to 3 with in the list of id of the mandat executed
                    l_strSQL.Append("DELETE FROM MDTMASTER ")
                    ' Only status-3 rows of this entity are deleted, whichever ids are listed.
                    l_strSQL.Append(" WHERE MDTMASTER.STATUS = 3 AND MDTMASTER.IDMANDAT in (")
                    l_strSQL.Append(l_NB_REF_RQ)
                    l_strSQL.Append(") AND VPNAME = '")
                    l_strSQL.Append(Entity_Name)
                    l_strSQL.Append("' ")

                    'Remove from deletion all records, which match the search criterias, 
                    'for which transaction has failed 
                    If l_IDMANDAT_NOT_TO_DO.Length <> 0 Then
                        ' The exclusion clause is added only for a non-empty list, since an empty
                        ' NOT IN () would not be valid SQL.
                        l_strSQL.Append(" and MDTMASTER.IDMANDAT not in (")
                        l_strSQL.Append(l_IDMANDAT_NOT_TO_DO.ToString())
                        l_strSQL.Append(")")
                    End If
                    'Execute the query of deletion the list of record selected 
                    l_objCommand.CommandText = l_strSQL.ToString
                    ' Execute fills l_lngRecAff with the affected row count, which becomes this
                    ' branch's result count.
                    l_objCommand.Execute(l_lngRecAff, , ExecuteOptionEnum.adExecuteNoRecords)
                    p_lngRecAffected = l_lngRecAff
                End If
            Else
                'Search the ID of the not checked records

                For l_i = 1 To l_tabRecords.GetLength(0) - 1
                    ' The loop starts at index 1, so entry 0 is never read. l_tabRecords must be
                    ' non-Nothing here, or GetLength throws; before this point it is only passed
                    ' to goAsyncMode. The part after the first '=' must convert with CLng, so
                    ' "ID=125" contributes 125.
                    l_pos = l_tabRecords(l_i).IndexOf("="c)

                    ' The first id is written bare and later ones with a leading comma, giving
                    ' lists such as 125,130,131.
                    If l_IDMANDAT_NOT_TO_DO.Length = 0 Then
                        l_IDMANDAT_NOT_TO_DO.Append(CLng(l_tabRecords(l_i).Substring(l_pos + 1, l_tabRecords(l_i).Length - 1 - l_pos)))
                    Else
                        l_IDMANDAT_NOT_TO_DO.Append(",")
                        l_IDMANDAT_NOT_TO_DO.Append(CLng(l_tabRecords(l_i).Substring(l_pos + 1, l_tabRecords(l_i).Length - 1 - l_pos)))
                    End If

                    ' Test of size of the list of values 
                    If l_IDMANDAT_NOT_TO_DO.Length > 2500 Or l_i = l_tabRecords.GetLength(0) - 1 Then
                        'Request of deleted record to the master mandat whose 
                        'status is equal to 3 except in list of id of the mandat executed
                        l_strSQL.Append("DELETE FROM MDTMASTER ")
                        ' A batch is sent once the list passes 2500 characters or at the last
                        ' entry, which bounds the IN list. With six-digit ids, 358 ids make 2505
                        ' characters, so each full batch holds 358 ids.
                        l_strSQL.Append(" WHERE MDTMASTER.STATUS = 3 AND MDTMASTER.IDMANDAT in (")
                        l_strSQL.Append(l_IDMANDAT_NOT_TO_DO.ToString())
                        l_strSQL.Append(") AND VPNAME = '")
                        l_strSQL.Append(Entity_Name)
                        l_strSQL.Append("'")

                        ' initialization of the property commandText of the object command
                        l_objCommand.CommandText = l_strSQL.ToString
                        ' The SQL buffer is cleared for each batch so the next DELETE is built
                        ' from scratch.
                        l_strSQL.Remove(0, l_strSQL.Length)

                        ' execution of the SQL request of deletion
                        l_objCommand.Execute(l_lngRecAff, , ExecuteOptionEnum.adExecuteNoRecords)

                        ' Counts from each batch are summed; batches deleting 300 and 12 rows give
                        ' 312.
                        p_lngRecAffected = p_lngRecAffected + CLng(l_lngRecAff)

                        ' Emptying the list starts the next batch.
                        l_IDMANDAT_NOT_TO_DO.Remove(0, l_IDMANDAT_NOT_TO_DO.Length)
                    End If
                Next
            End If
            'Commit the transaction
            l_objConnection.CommitTrans()
            ' affects the object command has nothing
            l_objCommand = Nothing

            l_objConnection.Close()
            l_objConnection = Nothing
            ' Reached only after the commit, so False here means every DELETE of the transaction
            ' ran.
            ImplDelMasse = False
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 
            '              Custom Code End 
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ 

        Catch e As Exception
            ' Passes the level returned by BeginTrans so the open transaction is handed to
            ' FreeDbContext; the level is still 0 if the error came before BeginTrans. Error code
            ' 61006 marks mass deletion.
            Call FreeDbContext(Nothing, l_objCommand, l_objConnection, l_nTrans)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61006]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61006]" + e.Message)
            End If
        Finally
            l_strSQL = Nothing
            l_IDMANDAT_NOT_TO_DO = Nothing
            l_lngRecAff = Nothing
        End Try

    End Function

#End Region

#Region "Method for deleting a mandate in master mandat"

    ''' ***********************************************************************************
    ''' FunctionName : ImplSupp()
    ''' Date : 18/08/2004
    ''' Purpose : Implement the method for Deleting of a mandat in master mandat      
    '''           
    '''           
    ''' Inputs :   ByVal p_strIdMandat : id of the mandate
    '''            
    ''' *************************************************************************************
    Public Sub ImplSupp(ByVal p_strIdMandat As String)
        ' variables defined
        Dim l_strSQL As New Text.StringBuilder("", 1024)
        ' Deletes one mandate by id, but only when it belongs to the current entity and has status
        ' 3. Any other mandate stays in place without an error, because the affected count is not
        ' read. The single statement runs without a transaction.
        Dim l_objConnection As Connection = New Connection
        Dim l_objCommand As Command = New Command

        Try
            'Init command
            InitCommand(l_objCommand, True)

            'Open the connection
            l_objConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_objConnection.Open(Dsn_Fi)
            'Init connection 
            InitConnection(l_objConnection)
            l_objCommand.ActiveConnection = l_objConnection
            'Access check on master mandate
            If Not IsMdtAccess(Entity_Name, l_objCommand, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If
            l_strSQL.Append("DELETE FROM MDTMASTER WHERE VPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("' AND STATUS = 3 AND IDMANDAT = ")
            ' Long.Parse with the invariant culture rejects non-numeric ids before the SQL is
            ' built.
            l_strSQL.Append(Long.Parse(p_strIdMandat, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            l_objCommand.CommandText = l_strSQL.ToString
            l_objCommand.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            l_objCommand = Nothing


            l_objConnection.Close()
            l_objConnection = Nothing


        Catch e As Exception
            ' Error code 61022 identifies failures of this single delete; level 0 is passed
            ' because no transaction was opened.
            Call FreeDbContext(Nothing, l_objCommand, l_objConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61022]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                Call RaiseComException("[61022]" + e.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try

    End Sub

#End Region

    Private Sub m_InitBenefFieldNotUsed(ByRef p_oHashBenefValue As Hashtable, ByRef l_oHashBenefType As Hashtable, ByVal p_blnCreate As Boolean)
        ' Prepares the beneficiary fields that input does not fill. With p_blnCreate True, each
        ' key is added with an empty value, and for most keys a STRING or INTEGER type is added to
        ' l_oHashBenefType; LOCAL_OR_CENTRAL, BENEFICIARY_GROUP and AVAILABLE_FOR get no type.
        ' Hashtable.Add throws on an existing key, so create mode fits only tables without these
        ' keys. Keep both branches in step when a field is added.
        If p_blnCreate Then
            'p_blnCreate parameter used to know if init or add of value into hashTableMandatValue
            p_oHashBenefValue.Add("LOCAL_OR_CENTRAL", "")
            p_oHashBenefValue.Add("ID_NATIONAL", "")
            l_oHashBenefType.Add("ID_NATIONAL", "STRING")
            p_oHashBenefValue.Add("BENEF_ID_OTHER_TYPE", "")
            l_oHashBenefType.Add("BENEF_ID_OTHER_TYPE", "INTEGER")
            p_oHashBenefValue.Add("BENEF_ID_OTHER", "")
            l_oHashBenefType.Add("BENEF_ID_OTHER", "STRING")
            p_oHashBenefValue.Add("BENEF_CODE_PROV", "")
            l_oHashBenefType.Add("BENEF_CODE_PROV", "STRING")
            p_oHashBenefValue.Add("BENEF_STATE", "")
            l_oHashBenefType.Add("BENEF_STATE", "STRING")
            p_oHashBenefValue.Add("BENEF_NON_RESIDENT", "")
            l_oHashBenefType.Add("BENEF_NON_RESIDENT", "INTEGER")
            p_oHashBenefValue.Add("BENEF_INTERLOCUTEUR", "")
            l_oHashBenefType.Add("BENEF_INTERLOCUTEUR", "STRING")
            p_oHashBenefValue.Add("BENEF_SERVICE", "")
            l_oHashBenefType.Add("BENEF_SERVICE", "STRING")
            p_oHashBenefValue.Add("BENEF_TELEPHONE", "")
            l_oHashBenefType.Add("BENEF_TELEPHONE", "STRING")
            p_oHashBenefValue.Add("BENEF_FAX", "")
            l_oHashBenefType.Add("BENEF_FAX", "STRING")
            p_oHashBenefValue.Add("BENEF_EMAIL", "")
            l_oHashBenefType.Add("BENEF_EMAIL", "STRING")
            p_oHashBenefValue.Add("PROPRIO_COMPTE", "")
            l_oHashBenefType.Add("PROPRIO_COMPTE", "INTEGER")
            p_oHashBenefValue.Add("NOM_PROPRIO", "")
            l_oHashBenefType.Add("NOM_PROPRIO", "STRING")
            p_oHashBenefValue.Add("ADDR_PROPRIO", "")
            l_oHashBenefType.Add("ADDR_PROPRIO", "STRING")
            p_oHashBenefValue.Add("CP_PROPRIO", "")
            l_oHashBenefType.Add("CP_PROPRIO", "STRING")
            p_oHashBenefValue.Add("VILLE_PROPRIO", "")
            l_oHashBenefType.Add("VILLE_PROPRIO", "STRING")
            p_oHashBenefValue.Add("AUTH_NUMBER", "")
            l_oHashBenefType.Add("AUTH_NUMBER", "STRING")
            p_oHashBenefValue.Add("BENEF_BANK_NAME", "")
            l_oHashBenefType.Add("BENEF_BANK_NAME", "STRING")
            p_oHashBenefValue.Add("BANK_ID_OTHER_TYPE", "")
            l_oHashBenefType.Add("BANK_ID_OTHER_TYPE", "INTEGER")
            p_oHashBenefValue.Add("BANK_ID_OTHER", "")
            l_oHashBenefType.Add("BANK_ID_OTHER", "STRING")
            p_oHashBenefValue.Add("BENEF_BIC_CODE1", "")
            l_oHashBenefType.Add("BENEF_BIC_CODE1", "STRING")
            p_oHashBenefValue.Add("POSTAL_ACCOUNT", "")
            l_oHashBenefType.Add("POSTAL_ACCOUNT", "STRING")
            p_oHashBenefValue.Add("BENEF_BANK_POST_CO", "")
            l_oHashBenefType.Add("BENEF_BANK_POST_CO", "STRING")
            p_oHashBenefValue.Add("BANK_CODE_PROV", "")
            l_oHashBenefType.Add("BANK_CODE_PROV", "STRING")
            p_oHashBenefValue.Add("BENEF_BANK_TOWN", "")
            l_oHashBenefType.Add("BENEF_BANK_TOWN", "STRING")

            p_oHashBenefValue.Add("BANK_STATE", "")
            l_oHashBenefType.Add("BANK_STATE", "STRING")
            p_oHashBenefValue.Add("BENEF_BANK_ADDRESS", "")
            l_oHashBenefType.Add("BENEF_BANK_ADDRESS", "STRING")

            p_oHashBenefValue.Add("DEVISE_ACCT", "")
            l_oHashBenefType.Add("DEVISE_ACCT", "STRING")
            p_oHashBenefValue.Add("DOM_ACCT", "")
            l_oHashBenefType.Add("DOM_ACCT", "STRING")
            p_oHashBenefValue.Add("BENEFICIARY_GROUP", "")
            p_oHashBenefValue.Add("AVAILABLE_FOR", "")
        Else
            ' Assigning through Item adds any missing key, so this branch does not fail on a table
            ' that was never initialised. It never touches the type table.
            p_oHashBenefValue.Item("LOCAL_OR_CENTRAL") = ""
            p_oHashBenefValue.Item("ID_NATIONAL") = ""

            p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = ""
            p_oHashBenefValue.Item("BENEF_ID_OTHER") = ""
            p_oHashBenefValue.Item("BENEF_CODE_PROV") = ""
            p_oHashBenefValue.Item("BENEF_STATE") = ""
            p_oHashBenefValue.Item("BENEF_NON_RESIDENT") = ""
            p_oHashBenefValue.Item("BENEF_INTERLOCUTEUR") = ""
            p_oHashBenefValue.Item("BENEF_SERVICE") = ""

            p_oHashBenefValue.Item("BENEF_TELEPHONE") = ""
            p_oHashBenefValue.Item("BENEF_FAX") = ""
            p_oHashBenefValue.Item("BENEF_EMAIL") = ""
            p_oHashBenefValue.Item("PROPRIO_COMPTE") = ""
            p_oHashBenefValue.Item("NOM_PROPRIO") = ""
            p_oHashBenefValue.Item("ADDR_PROPRIO") = ""
            p_oHashBenefValue.Item("CP_PROPRIO") = ""
            p_oHashBenefValue.Item("VILLE_PROPRIO") = ""
            p_oHashBenefValue.Item("AUTH_NUMBER") = ""

            p_oHashBenefValue.Item("BENEF_BANK_NAME") = ""
            p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = ""
            p_oHashBenefValue.Item("BANK_ID_OTHER") = ""
            p_oHashBenefValue.Item("BENEF_BIC_CODE1") = ""
            p_oHashBenefValue.Item("POSTAL_ACCOUNT") = ""
            p_oHashBenefValue.Item("BENEF_BANK_POST_CO") = ""
            p_oHashBenefValue.Item("BANK_CODE_PROV") = ""
            p_oHashBenefValue.Item("BENEF_BANK_TOWN") = ""


            p_oHashBenefValue.Item("BANK_STATE") = ""
            p_oHashBenefValue.Item("BENEF_BANK_ADDRESS") = ""

            p_oHashBenefValue.Item("DEVISE_ACCT") = ""
            p_oHashBenefValue.Item("DOM_ACCT") = ""

            p_oHashBenefValue.Item("BENEFICIARY_GROUP") = ""
            p_oHashBenefValue.Item("AVAILABLE_FOR") = ""
        End If
    End Sub

    Public Sub m_SetDefaultValue(ByRef p_oHashMandatValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator)
        ' Fills each empty mandate field with the default at the matching XPath under default_data
        ' through SetTagValue. Every key read here must exist in the table, because Item returns
        ' Nothing for a missing key and ToString then throws. Both relative dates start from the
        ' current time.
        Dim l_datMigr As Date = System.DateTime.Now
        Dim l_datNow As Date = System.DateTime.Now
        Dim l_strVal As String = Nothing

        If String.IsNullOrEmpty(p_oHashMandatValue.Item("PAYEUR_EMAIL").ToString) Then SetTagValue(p_oHashMandatValue, "PAYEUR_EMAIL", "//mandate_list/mandate/default_data/mailpdf", p_objXmlDoc, True)
        If String.IsNullOrEmpty(p_oHashMandatValue.Item("SCHEMASDD").ToString) Then SetTagValue(p_oHashMandatValue, "SCHEMASDD", "//mandate_list/mandate/default_data/scheme", p_objXmlDoc, True)
        If String.IsNullOrEmpty(p_oHashMandatValue.Item("RECURRENCE").ToString) Then SetTagValue(p_oHashMandatValue, "RECURRENCE", "//mandate_list/mandate/default_data/caracteristics/dd_type", p_objXmlDoc, True)
        If String.IsNullOrEmpty(p_oHashMandatValue.Item("DATE_MIGR_FLAG").ToString) Then SetTagValue(p_oHashMandatValue, "DATE_MIGR_FLAG", "//mandate_list/mandate/default_data/caracteristics/mandate_type", p_objXmlDoc, True)
        ' The migration date is defaulted only when DATE_MIGR_FLAG, which may have just been
        ' defaulted above, equals "MIGRATE" exactly, so the flag must be resolved first.
        If String.IsNullOrEmpty(p_oHashMandatValue.Item("DATE_MIGR").ToString) AndAlso String.Compare(p_oHashMandatValue.Item("DATE_MIGR_FLAG").ToString, "MIGRATE") = 0 Then
            SetTagValue(p_oHashMandatValue, "DATE_MIGR", "//mandate_list/mandate/default_data/caracteristics/migration_date", p_objXmlDoc, True)
            ' Spaces are stripped, so "J + 5" reads as "J+5".
            l_strVal = p_oHashMandatValue.Item("DATE_MIGR").ToString.Replace(" ", "")
            ' "J" alone means today, written as MM/dd/yyyy with the invariant format.
            If l_strVal.ToUpperInvariant = "J" Then
                p_oHashMandatValue.Item("DATE_MIGR") = l_datMigr.ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo)
            ElseIf l_strVal.Length > 2 Then
                ' A value longer than two characters whose second character is + or - holds a day
                ' offset from index 1. "J+5" gives Substring(1) = "+5", so today plus five days;
                ' "J-3" gives today minus three. The first character is not checked. A longer
                ' value without a sign stays as SetTagValue left it.
                If String.Compare(l_strVal.Substring(1, 1), "+") = 0 OrElse String.Compare(l_strVal.Substring(1, 1), "-") = 0 Then
                    l_datMigr = l_datMigr.AddDays(CType(l_strVal.Substring(1), Double))
                    p_oHashMandatValue.Item("DATE_MIGR") = l_datMigr.ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo)
                End If
            Else
                ' Values of two characters or fewer other than J, such as "J5", clear the date.
                p_oHashMandatValue.Item("DATE_MIGR") = "" 'no action
            End If
        End If

        If String.IsNullOrEmpty(p_oHashMandatValue.Item("DATE_SIGN").ToString) Then
            SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//mandate_list/mandate/default_data/caracteristics/signature/date", p_objXmlDoc, True)
            ' "MIG" copies whatever DATE_MIGR holds after the block above, which is why the
            ' migration date is resolved before the signature date.
            If String.Compare(p_oHashMandatValue.Item("DATE_SIGN").ToString, "MIG") = 0 Then
                p_oHashMandatValue.Item("DATE_SIGN") = p_oHashMandatValue.Item("DATE_MIGR").ToString
            Else
                ' Otherwise the signature default follows the same J, J+n and J-n rules as the
                ' migration date.
                l_strVal = p_oHashMandatValue.Item("DATE_SIGN").ToString.Replace(" ", "")
                If l_strVal.ToUpperInvariant = "J" Then
                    p_oHashMandatValue.Item("DATE_SIGN") = l_datNow.ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo)
                ElseIf l_strVal.Length > 2 Then
                    If String.Compare(l_strVal.Substring(1, 1), "+") = 0 OrElse String.Compare(l_strVal.Substring(1, 1), "-") = 0 Then
                        l_datNow = l_datNow.AddDays(CType(l_strVal.Substring(1), Double))
                        p_oHashMandatValue.Item("DATE_SIGN") = l_datNow.ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo)
                    End If
                Else
                    p_oHashMandatValue.Item("DATE_SIGN") = "" 'no action
                End If
            End If
        End If

        If String.IsNullOrEmpty(p_oHashMandatValue.Item("DATE_SIGN_WHERE").ToString) Then SetTagValue(p_oHashMandatValue, "DATE_SIGN_WHERE", "//mandate_list/mandate/default_data/caracteristics/signature/place", p_objXmlDoc, True)

        l_datMigr = Nothing : l_datNow = Nothing : l_strVal = Nothing
    End Sub

End Class
