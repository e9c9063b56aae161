Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.IO

Partial Public Class ImplMDTE
    Inherits BASE

    ''' <summary>
    ''' PRIVATE : Si le fichier PDF est présent
    ''' </summary>
    ''' <param name="p_strIdMandat">Id interne du MANDAT</param>
    ''' <param name="p_oCmd">The ADODB Command object.</param>
    ''' <param name="p_strPdfFileName">PDF filename</param>
    ''' <returns>blnFileExists = TRUE if the pdf file is present</returns>
    Private Function m_IsPdfFilePresent(ByVal p_strIdMandat As String, _
                                        ByRef p_oCmd As ADODB.Command, _
                                        ByRef p_strPdfFileName As String _
                                                              ) As Boolean

        ' oRs serves both queries and stays Nothing until the first Execute, so FreeDbContext in
        ' the Catch block gets Nothing, an open recordset or a closed one, depending on where the
        ' failure happens.
        Dim oRs As ADODB.Recordset = Nothing
        ' One builder holds both queries; it is emptied with Remove after each Execute so the
        ' second query does not start with the first query's text.
        Dim oSQL As New StringBuilder("", 4096)
        Dim blnFileExists As Boolean = False
        ' Collects a single string of name = 'value'; assignments that is passed as one argument
        ' to the PDF generation call.
        Dim oSQLValues As New StringBuilder("", 4096)
        Dim strFichGenere As String = Nothing
        Dim blnVerifpdf As Boolean = False

        ' The key goes between the country code and the account number when the debtor IBAN is
        ' composed; country "XX", key "12" and account "ABC" give "XX12ABC".
        Dim ibanKey As String = ""      'iban key (country, ctrlKey, account)
        Dim bicCodeKey As String = ""   'bic code key
        Dim bicCodeKey1 As String = ""  'second bic code key
        Dim contractDebtorAccountCountry As String = ""
        Dim contractDebtorAccountNumber As String = ""
        Dim convertedSignDate As String = ""
        Dim strPdfLanguageSuffix As String = ""

        ' The result stays False unless PDF checking is enabled, the template file exists and the
        ' generation call returns without an exception.
        m_IsPdfFilePresent = False

        Try
            'vérification de l'activation de la génération pdf
            oSQL.Append("SELECT FVERIFPDF ")
            oSQL.Append("FROM MDTOPTPDF ")
            ' Apostrophes in Entity_Name are doubled so a name such as O'Neil does not end the SQL
            ' literal early.
            oSQL.Append("WHERE VPNAME = '")
            oSQL.Append(Replace(Entity_Name, "'", "''"))
            oSQL.Append("'")
            p_oCmd.CommandText = oSQL.ToString
            ' No row, or any FVERIFPDF other than 1, leaves blnVerifpdf False; the function then
            ' returns False without reading the folder or the mandate.
            oRs = p_oCmd.Execute()
            oSQL.Remove(0, oSQL.Length)
            If Not (oRs.EOF) Then
                ' CInt cannot convert a NULL field, so a NULL FVERIFPDF throws and goes to the
                ' Catch block.
                If CInt(oRs.Fields("FVERIFPDF").Value) = 1 Then
                    blnVerifpdf = True
                End If
            End If

            ' Closed here because oRs is reassigned by the mandate query below.
            oRs.Close()
            oRs = Nothing

            If blnVerifpdf = True Then
                ' A quick filter: when Install_Path holds no file matching "*_*.pdf", the mandate
                ' query is skipped and the result is False.
                If IO.Directory.GetFiles(Install_Path, "*_*.pdf").Length > 0 Then
                    oSQL.Append("SELECT MDTMASTER.REFERENCE AS REF,")
                    ' SCHEMASDD 0 gives CORE and 1 gives B2B; any other value, NULL included,
                    ' falls to ELSE and gives COR1.
                    oSQL.Append("CASE ")
                    oSQL.Append("WHEN MDTMASTER.SCHEMASDD = 0 THEN 'CORE' ")
                    oSQL.Append("WHEN MDTMASTER.SCHEMASDD = 1 THEN 'B2B' ")
                    oSQL.Append("ELSE 'COR1' ")
                    oSQL.Append("END AS SCHEMA_LABEL,")
                    oSQL.Append("BENEF.BENEF_LABEL AS PAYEUR_LABEL,")
                    oSQL.Append("BENEF.BENEF_ADDRESS AS PAYEUR_ADR,")
                    oSQL.Append("BENEF.BENEF_POST_CODE AS PAYEUR_CPT,")
                    oSQL.Append("BENEF.BENEF_TOWN AS PAYEUR_CITY,")
                    oSQL.Append("BENEF.BENEF_COUNTRY AS PAYEUR_CNT,")
                    oSQL.Append("CASE ")
                    ' A NULL BIC becomes a single space, which the Trim calls below turn into an
                    ' empty string for the IsNullOrEmpty tests.
                    oSQL.Append("WHEN BENEF.BENEF_BIC_CODE IS NULL THEN ' ' ")
                    oSQL.Append("ELSE BENEF.BENEF_BIC_CODE ")
                    oSQL.Append("END AS PAYEUR_BIC_CODE,")
                    oSQL.Append("CASE ")
                    oSQL.Append("WHEN BENEF.BENEF_BIC_CODE1 IS NULL THEN ' ' ")
                    oSQL.Append("ELSE BENEF.BENEF_BIC_CODE1 ")
                    oSQL.Append("END AS PAYEUR_BIC_CODE1,")
                    oSQL.Append("BENEF.BENEF_BANK_NAME AS PAYEUR_BANK_NAME,")
                    oSQL.Append("BENEF.BENEF_BANK_ADDRESS AS PAYEUR_BANK_ADR,")
                    oSQL.Append("BENEF.BENEF_BANK_COUNTRY AS PAYEUR_BANK_CNT,")
                    oSQL.Append("BENEF.BENEF_RIB AS PAYEUR_CPT_CODE,")
                    oSQL.Append("MDTMASTER.PAYEUR_EMAIL,MDTMASTER.PAYEUR_TELEPHONE,")
                    oSQL.Append("ENTITE.NOM AS CREAN_LABEL,")
                    ' The concatenated ICS label is used twice: it builds the template file name
                    ' and fills varCREDITORICS.
                    oSQL.Append("{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL,")
                    oSQL.Append("SIGN_ENT.ADRESSE1 AS CREAN_ADR1,")
                    oSQL.Append("SIGN_ENT.ADRESSE2 AS CREAN_ADR2,")
                    oSQL.Append("SIGN_ENT.ADRESSE3 AS CREAN_ADR3,")
                    oSQL.Append("SIGN_ENT.CODE_POSTAL AS CREAN_CPT,")
                    oSQL.Append("SIGN_ENT.VILLE AS CREAN_CITY,")
                    oSQL.Append("SIGN_ENT.CODEPAYS AS CREAN_CNT,")
                    oSQL.Append("MDTMASTER.INFO_CPLT_LANG,")
                    oSQL.Append("MDTMASTER.RECURRENCE AS TYPERECUR,")
                    oSQL.Append("MDTMASTER.DATE_SIGN AS DATESIGN,")
                    oSQL.Append("MDTMASTER.DATE_SIGN_WHERE AS DATESIGNWHERE,")
                    oSQL.Append("MDTMASTER.CNT_NUM_ID AS CNTNUMID,")
                    oSQL.Append("MDTMASTER.CNT_DESC AS CNTDESC,")
                    oSQL.Append("MDTMASTER.CNT_DEB_PAY_FOR_NAME AS CNTDEBPAYFORNAME,")
                    oSQL.Append("MDTMASTER.CNT_DEB_PAY_FOR_ID AS CNTDEBPAYFORID,")
                    oSQL.Append("MDTMASTER.CNT_CREAN_PAY_FOR_NAME AS CNTCREANPAYFORNAME,")
                    oSQL.Append("MDTMASTER.CNT_CREAN_PAY_FOR_ID AS CNTCREANPAYFORID,")
                    oSQL.Append("MDTMASTER.INFO_CPLT_BACK AS INFOCPLTBACK,")
                    oSQL.Append("MDTMASTER.INFO_CPLT_OTHER AS INFOCPLTOTHER,")
                    oSQL.Append("MDTMASTER.CNT_ID_DEB ")
                    oSQL.Append("FROM MDTMASTER ")

                    ' Outer joins keep the mandate row when its entity, signature address, ICS or
                    ' beneficiary row is missing; those columns then come back NULL.
                    oSQL.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
                    oSQL.Append(" LEFT OUTER JOIN SIGN_ENT ON MDTMASTER.PAYE = SIGN_ENT.VPNAME")
                    oSQL.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
                    oSQL.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")

                    oSQL.Append(" WHERE MDTMASTER.VPNAME = '")
                    oSQL.Append(Replace(Entity_Name, "'", "''"))
                    oSQL.Append("' AND MDTMASTER.IDMANDAT = ")
                    ' CLng makes the id numeric before it is concatenated, so a non-numeric id
                    ' throws here instead of reaching the SQL.
                    oSQL.Append(CLng(p_strIdMandat).ToString())

                    p_oCmd.CommandText = oSQL.ToString
                    oRs = p_oCmd.Execute
                    oSQL.Remove(0, oSQL.Length)

                    If oRs.EOF = False Then
                        ' A NULL language code gives an empty string, as does any code not listed;
                        ' the suffix then stays empty and the name ends in "_.pdf".
                        Select Case oRs.Fields("INFO_CPLT_LANG").Value.ToString
                            Case "1031" 'German
                                strPdfLanguageSuffix = "DE"
                            Case "1033" 'British
                                strPdfLanguageSuffix = "GB"
                            Case "1034" 'Spanish
                                strPdfLanguageSuffix = "ES"
                            Case "1036" 'French
                                strPdfLanguageSuffix = "FR"
                            Case "1110" 'Galician
                                strPdfLanguageSuffix = "gl-ES"
                            Case "1027" 'Catalan
                                strPdfLanguageSuffix = "ca-ES"
                            Case "1069"
                                strPdfLanguageSuffix = "eu-ES" 'Basque
                            Case "1040"
                                strPdfLanguageSuffix = "IT"    'Italian
                            Case "1043"
                                strPdfLanguageSuffix = "NL"    'Dutch
                            Case "2070" 'Portuguese
                                strPdfLanguageSuffix = "PT"
                        End Select

                        ' Install_Path is joined without a separator, so it must already end with
                        ' one; "C:\App\", ICS label "XX12ABC" and code 1036 give
                        ' "C:\App\XX12ABC_FR.pdf".
                        strFichGenere = Install_Path & GetValueFromDbToStr(oRs, "ICS_LABEL") & "_" & strPdfLanguageSuffix & ".pdf"

                        'Le fichier pdf existe
                        If IO.File.Exists(strFichGenere) Then
                            'Init variables - 1ère Partie
                            bicCodeKey = oRs.Fields("PAYEUR_BIC_CODE").Value.ToString().Trim()
                            ' Together with the SQL CASE, Trim leaves an empty string for each
                            ' missing BIC code.
                            bicCodeKey1 = oRs.Fields("PAYEUR_BIC_CODE1").Value.ToString().Trim()
                            contractDebtorAccountCountry = oRs.Fields("PAYEUR_BANK_CNT").Value.ToString
                            contractDebtorAccountNumber = oRs.Fields("PAYEUR_CPT_CODE").Value.ToString

                            ' When DATESIGN is NULL, convertedSignDate stays empty and varSIGNDATE
                            ' is written as ''.
                            If (oRs.Fields("DATESIGN").Value IsNot System.DBNull.Value) Then
                                If String.Compare(oRs.Fields("INFO_CPLT_LANG").Value.ToString, "1033") = 0 Then
                                    ' Only code 1033 puts the month first: 5 March 2024 gives
                                    ' "03/05/2024" here and "05/03/2024" in the Else branch; "/"
                                    ' is written as the current culture's date separator.
                                    convertedSignDate = CDate(oRs.Fields("DATESIGN").Value).ToString("MM/dd/yyyy")
                                Else
                                    convertedSignDate = CDate(oRs.Fields("DATESIGN").Value).ToString("dd/MM/yyyy")
                                End If
                            End If
                            'Init iban key
                            If (String.Compare(contractDebtorAccountCountry, "BG") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "GI") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "IE") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "NL") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "RO") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "GB") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "MT") = 0 OrElse _
                                String.Compare(contractDebtorAccountCountry, "LV") = 0) Then
                                'les pays UNIQUEMENT assujettis à la clé RIB
                                If String.IsNullOrEmpty(bicCodeKey) AndAlso String.IsNullOrEmpty(bicCodeKey1) Then
                                    ' For the listed countries the key is computed only when a BIC
                                    ' code exists; with both codes empty the IBAN becomes country
                                    ' plus account with no key.
                                    ibanKey = ""
                                Else
                                    ' The second BIC code takes precedence over the first when
                                    ' both are filled.
                                    If Not String.IsNullOrEmpty(bicCodeKey1) Then
                                        ibanKey = GetIBANKeyAccount(contractDebtorAccountNumber, contractDebtorAccountCountry, bicCodeKey1)
                                    Else
                                        ibanKey = GetIBANKeyAccount(contractDebtorAccountNumber, contractDebtorAccountCountry, bicCodeKey)
                                    End If
                                End If
                            Else
                                ' For every other country the key is computed without a BIC code.
                                ibanKey = GetIBANKeyAccount(contractDebtorAccountNumber, contractDebtorAccountCountry, "")
                            End If

                            'Init variables - 2nd Partie
                            With oSQLValues
                                ' Each value is inserted between single quotes as it stands; a
                                ' NULL column formats as empty text.
                                .AppendFormat("varRUM = '{0}';", oRs.Fields("REF").Value)
                                .AppendFormat("varSCHEME = '{0}';", oRs.Fields("SCHEMA_LABEL").Value)
                                .AppendFormat("varDEBTORNAME = '{0}';", oRs.Fields("PAYEUR_LABEL").Value)
                                .AppendFormat("varDEBTORADR = '{0}';", oRs.Fields("PAYEUR_ADR").Value)
                                .AppendFormat("varDEBTORPOSTCODE = '{0}';", oRs.Fields("PAYEUR_CPT").Value)
                                .AppendFormat("varDEBTORTOWN = '{0}';", oRs.Fields("PAYEUR_CITY").Value)
                                .AppendFormat("varDEBTORCOUNTRY = '{0}';", oRs.Fields("PAYEUR_CNT").Value)
                                .AppendFormat("varDEBTOREMAIL = '{0}';", oRs.Fields("PAYEUR_EMAIL").Value)
                                .AppendFormat("varDEBTORPHONE = '{0}';", oRs.Fields("PAYEUR_TELEPHONE").Value)
                                ' The IBAN is composed from country, key and account, matching the
                                ' order shown for ibanKey above.
                                .AppendFormat("varDEBTORIBAN = '{0}{1}{2}';", contractDebtorAccountCountry, ibanKey, contractDebtorAccountNumber)
                                ' This takes the raw field, not the trimmed bicCodeKey, so a
                                ' missing BIC appears as a single space rather than as empty text.
                                .AppendFormat("varDEBTORBKBIC = '{0}';", oRs.Fields("PAYEUR_BIC_CODE").Value)
                                .AppendFormat("varDEBTORBKNAME = '{0}';", oRs.Fields("PAYEUR_BANK_NAME").Value)
                                .AppendFormat("varDEBTORBKADR = '{0}';", oRs.Fields("PAYEUR_BANK_ADR").Value)
                                ' The bank country and the IBAN prefix both come from
                                ' PAYEUR_BANK_CNT.
                                .AppendFormat("varDEBTORBKCOUNTRY = '{0}';", contractDebtorAccountCountry)
                                .AppendFormat("varCREDITORNAME = '{0}';", oRs.Fields("CREAN_LABEL").Value)
                                .AppendFormat("varCREDITORICS = '{0}';", oRs.Fields("ICS_LABEL").Value)
                                ' The three address lines are joined with single spaces; NULL
                                ' lines leave extra spaces in the value.
                                .AppendFormat("varCREDITORADR = '{0} {1} {2}';", oRs.Fields("CREAN_ADR1").Value, oRs.Fields("CREAN_ADR2").Value, oRs.Fields("CREAN_ADR3").Value)
                                .AppendFormat("varCREDITORPOSTCODE = '{0}';", oRs.Fields("CREAN_CPT").Value)
                                .AppendFormat("varCREDITORTOWN = '{0}';", oRs.Fields("CREAN_CITY").Value)
                                .AppendFormat("varCREDITORCOUNTRY = '{0}';", oRs.Fields("CREAN_CNT").Value)
                                .AppendFormat("varRECURTYPE = '{0}';", oRs.Fields("TYPERECUR").Value)
                                .AppendFormat("varSIGNDATE = '{0}';", convertedSignDate)
                                .AppendFormat("varSIGNPLACE = '{0}';", oRs.Fields("DATESIGNWHERE").Value)
                                .AppendFormat("varULTMDEBTORNAME = '{0}';", oRs.Fields("CNTDEBPAYFORNAME").Value)
                                .AppendFormat("varULTMDEBTORID = '{0}';", oRs.Fields("CNTDEBPAYFORID").Value)
                                .AppendFormat("varULTIMCREDITORNAME = '{0}';", oRs.Fields("CNTCREANPAYFORNAME").Value)
                                .AppendFormat("varULTIMCREDITORID = '{0}';", oRs.Fields("CNTCREANPAYFORID").Value)
                                .AppendFormat("varCONTRACTID = '{0}';", oRs.Fields("CNTNUMID").Value)
                                .AppendFormat("varCONTRACTDESC = '{0}';", oRs.Fields("CNTDESC").Value)
                                .AppendFormat("varCONTRACTDEBTORID = '{0}';", oRs.Fields("CNT_ID_DEB").Value)
                                .AppendFormat("varRETURNTO = '{0}';", oRs.Fields("INFOCPLTBACK").Value)
                                .AppendFormat("varADDINFOS = '{0}';", oRs.Fields("INFOCPLTOTHER").Value)
                            End With

                            ' Receives the mandate id, the output name, the template path and the
                            ' assignment string; blnFileExists turns True only after this call
                            ' returns.
                            m_GeneratePdfFromIText(p_strIdMandat, p_strPdfFileName, strFichGenere, oSQLValues.ToString)
                            blnFileExists = True
                        End If
                    End If

                    ' Closed whether or not the mandate row was found, since both paths reach this
                    ' point.
                    oRs.Close()
                    oRs = Nothing
                End If
            End If

            'renvoi de l'existance ou non du fichier PDF
            m_IsPdfFilePresent = blnFileExists

        Catch ex As Exception
            ' Errors are reported with the prefix [61051]; the stack trace is added inside <!--
            ' --> only while WriteStackTrace is False, and the flag is then set so later reports
            ' carry the message alone.
            FreeDbContext(oRs)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61051]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61051]" & ex.Message)
            End If
        Finally
            ' Runs on success and on failure and releases the builder and the strings built above.
            oSQL = Nothing
            strFichGenere = Nothing
            ibanKey = Nothing
            bicCodeKey = Nothing
            bicCodeKey1 = Nothing
            contractDebtorAccountCountry = Nothing
            contractDebtorAccountNumber = Nothing
            convertedSignDate = Nothing
            strPdfLanguageSuffix = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection and a transaction, checks MASTERMDTE access, fills the signing object
    ''' from the request, sends it, decrements the signature counter, stores the token on the
    ''' mandate and commits. It returns the token "result;sessiontoken;operation".
    ''' </summary>
    Public Function ImplSign(ByRef p_objValues As REQUESTDATA) As String
        ' The signing object is released in Finally whether or not Send succeeded.
        Dim objOtut As New Sage.Eb.Mandate.Sign.OpenTrust
        Dim oCnx As ADODB.Connection = New ADODB.Connection()
        Dim oCmd As ADODB.Command = New ADODB.Command()
        Dim strToken As String = ""
        Dim lngTrsId As Integer = 0
        ImplSign = ""
        Try
            InitCommand(oCmd, True)
            ' The client cursor location is set before Open so that it applies to this connection.
            oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi, "", "", -1)
            InitConnection(oCnx)
            oCmd.ActiveConnection = oCnx
            ' BeginTrans returns the nesting level; it is kept so the Catch block can pass it to
            ' FreeDbContext.
            lngTrsId = oCnx.BeginTrans
            If Not IsMdtAccess(Entity_Name, oCmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Both certificate names are resolved through m_GetCertifFilePath, which throws for
            ' any name outside the MdteCertif folder, before any request is sent.
            objOtut.P12_AUTHENT_PATH = m_GetCertifFilePath(p_objValues("P12_AUTHENT_PATH").ToString())
            objOtut.P12_AUTHENT_PWD = p_objValues("P12_AUTHENT_PWD").ToString()
            objOtut.P12_SIGN_PATH = m_GetCertifFilePath(p_objValues("P12_SIGN_PATH").ToString())
            objOtut.P12_SIGN_PWD = p_objValues("P12_SIGN_PWD").ToString()
            objOtut.APPROVAL_URL_ROOT = p_objValues("APPROVAL_URL_ROOT").ToString
            objOtut.PSM_CONNECTOR_URL = p_objValues("PSM_CONNECTOR_URL").ToString()
            objOtut.WORKSPACE = p_objValues("WORKSPACE").ToString()
            objOtut.APPID = p_objValues("APPID").ToString()
            objOtut.SERVID = p_objValues("SERVID").ToString()
            ' SPAREID becomes Nothing when the key is absent or empty; the other keys are read
            ' with ToString directly.
            objOtut.SPAREID = If(p_objValues("SPAREID") Is Nothing OrElse String.IsNullOrEmpty(p_objValues("SPAREID").ToString()), Nothing, p_objValues("SPAREID").ToString())
            objOtut.OTP_SMS_PHONE = p_objValues("OTP_SMS_PHONE").ToString
            objOtut.OTP_SMS_TEXT = p_objValues("OTP_SMS_TEXT").ToString
            objOtut.SIGN_FILE_NAME = p_objValues("SIGN_FILE_NAME").ToString()
            objOtut.SIGN_FILE_PATH = p_objValues("SIGN_FILE_PATH").ToString()
            objOtut.SIGN_FILE_DESC = p_objValues("SIGN_FILE_DESC").ToString()
            objOtut.RETURN_URL = p_objValues("URLRETURN").ToString
            objOtut.RA_NAME = p_objValues("RANAME").ToString()
            objOtut.USER_EMAIL = p_objValues("USEREMAIL").ToString()
            objOtut.USER_NAME = p_objValues("USERNAME").ToString()
            objOtut.USER_LOCALISATION = p_objValues("USERLOC").ToString()
            ' CInt throws on a non-numeric coordinate, which stops the method before Send is
            ' called.
            objOtut.SIGN_X = CInt(p_objValues("SIGN_X").ToString())
            objOtut.SIGN_Y = CInt(p_objValues("SIGN_Y").ToString())
            objOtut.SIGN_W = CInt(p_objValues("SIGN_W").ToString())
            objOtut.SIGN_H = CInt(p_objValues("SIGN_H").ToString())
            ' Send is called once; its result, the session token id and the operation id are
            ' joined with semicolons, so "OK", "T1" and "O2" give "OK;T1;O2".
            strToken = objOtut.Send().ToString() & ";" & objOtut.SESSION_TOKENID & ";" & objOtut.SESSION_OPERATIONID
            ' IDICS 0 selects the row whose IDICS is NULL; any other value is turned back into an
            ' integer before it goes into the SQL.
            If CInt(p_objValues("IDICS").ToString()) = 0 Then
                oCmd.CommandText = "UPDATE MDTESIGNELECT SET MAXNBRESIGN = MAXNBRESIGN - 1 WHERE IDICS IS NULL"
            Else
                oCmd.CommandText = "UPDATE MDTESIGNELECT SET MAXNBRESIGN = MAXNBRESIGN - 1 WHERE IDICS = " & CInt(p_objValues("IDICS").ToString()).ToString()
            End If
            oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ' The token is stored as a Unicode literal with apostrophes doubled, and IDMANDAT
            ' passes through CLng before it is concatenated.
            oCmd.CommandText = "UPDATE MDTMASTER SET SIGNINFO = N'" & Replace(strToken, "'", "''") & "', ID_LAST_ACTION = 18 WHERE IDMANDAT = " & CLng(p_objValues("IDMANDAT").ToString()).ToString()
            oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ' Both updates are committed together; Send has already run by now, so a failure in
            ' either update does not undo the remote operation.
            oCnx.CommitTrans()
            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            ' The token is returned only after the commit and the close have succeeded.
            ImplSign = strToken
        Catch ex As Exception
            ' The command, connection and transaction level go to FreeDbContext, and the error is
            ' reported with [61052] following the same stack-trace rule as above.
            FreeDbContext(, oCmd, oCnx, lngTrsId)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61052]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61052]" & ex.Message)
            End If
        Finally
            objOtut = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a certificate name inside Install_Path\MdteCertif\; "a.p12" is accepted, while
    ''' "..\a.p12" resolves to Install_Path\a.p12 and throws ArgumentException.
    ''' </summary>
    Private Function m_GetCertifFilePath(ByVal p_strFileName As String) As String
        ' A backslash is added only when Install_Path lacks one, so the folder name is never
        ' doubled or run together.
        Dim strBase As String = If(Install_Path.EndsWith("\"), Install_Path, Install_Path & "\") & "MdteCertif\"
        Dim strFullBase As String = Path.GetFullPath(strBase)
        Dim strFull As String = Path.GetFullPath(strBase & p_strFileName)
        ' The base keeps its trailing backslash after GetFullPath, so a sibling folder such as
        ' MdteCertifX does not pass the prefix test; an empty name resolves to the base itself and
        ' passes.
        If Not strFull.StartsWith(strFullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid certificate file name.")
        End If
        ' Returns the joined path, not the normalized one; both point to the same file once
        ' resolved.
        Return strBase & p_strFileName
    End Function
End Class
