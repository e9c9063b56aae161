Imports System.IO
Imports ADODB

Imports System.Text
Imports System.Security
Imports System.Net
Imports Microsoft.VisualBasic.DateAndTime

Imports System.Runtime.InteropServices

Partial Public Class ImplMDTE
    Inherits BASE

    ''' <summary>
    ''' Applies one signature-related change to the MDTMASTER row named by IDMDTE. MDTEACT "REL" or
    ''' "ANN" (exact, case-sensitive match) rewrites the action and status columns. Otherwise a
    ''' PDFFILE value stores that file's bytes together with the signing date and place. If MDTEACT
    ''' is neither and PDFFILE is absent, only the access check runs. Errors are re-raised with the
    ''' 61034 prefix.
    ''' </summary>
    Public Sub ImplInsertPdfSign(ByRef p_objValues As REQUESTDATA)

        Dim m_sSQL As New Text.StringBuilder("", 512)
        Dim m_oPdfReader As BinaryReader = Nothing
        Dim m_CnxBat As New ADODB.Connection
        Dim m_CmdBat As New ADODB.Command
        Dim m_lngFicLen As Integer
        Dim m_dateArray() As String
        Dim m_MdteAct As String = ""
        Try
            ' Opens a connection for this call alone. It is closed on every exit: below on
            ' success, or through FreeDbContext in the Catch.
            Call InitCommand(m_CmdBat, True)

            'connexion une seule fois à la base
            m_CnxBat.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_CnxBat.Open(Dsn_Fi)
            InitConnection(m_CnxBat)
            m_CmdBat.ActiveConnection = m_CnxBat

            ' The access check runs before any branch, so no UPDATE is sent for an entity that
            ' fails it.
            If IsMdtAccess(Entity_Name, m_CmdBat, "MASTERMDTE") = False Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' A missing MDTEACT becomes an empty string, so the comparisons below fall through to
            ' the PDF branch instead of failing on Nothing.
            m_MdteAct = If(p_objValues("MDTEACT") Is Nothing, "", p_objValues("MDTEACT").ToString)
            If String.Compare(m_MdteAct, "REL") = 0 Then
                'Annule la signature dans ce cas la
                'La signature a été enlevée
                m_sSQL.Append("UPDATE MDTMASTER SET ID_LAST_ACTION = 26, STATUS = 6, SIGNINFO = NULL ")
                m_sSQL.Append(", VUNAME_LAST_ACTION = '")
                ' Single quotes are doubled so a name containing an apostrophe stays inside the
                ' SQL literal. A Nothing user name is written as an empty string.
                m_sSQL.Append(If(User_Name, "").Replace("'", "''"))
                m_sSQL.Append("'")
                ' The N prefix makes this a Unicode literal, so accented full names are kept.
                m_sSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                m_sSQL.Append(FullUser_Name.Replace("'", "''"))
                m_sSQL.Append("'")
                m_sSQL.Append(" WHERE IDMANDAT = ")
                ' CLng converts the id before concatenation. A non-numeric IDMDTE throws here, and
                ' its text never reaches the SQL.
                m_sSQL.Append(CLng(p_objValues("IDMDTE").ToString))
                m_CmdBat.CommandText = m_sSQL.ToString
                ' The builder is cleared right after its text is copied to CommandText, so the
                ' next statement starts from an empty buffer.
                m_sSQL.Remove(0, m_sSQL.Length)
                m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ElseIf String.Compare(m_MdteAct, "ANN") = 0 Then
                'Annulation de la signature 
                'remise du mandat à l'état En attente de validation
                m_sSQL.Append("UPDATE MDTMASTER SET ID_LAST_ACTION = 3, STATUS = 2 ")
                m_sSQL.Append(", VUNAME_LAST_ACTION = '")
                m_sSQL.Append(If(User_Name, "").Replace("'", "''"))
                m_sSQL.Append("'")
                m_sSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                m_sSQL.Append(FullUser_Name.Replace("'", "''"))
                m_sSQL.Append("'")
                m_sSQL.Append(" WHERE IDMANDAT = ")
                m_sSQL.Append(CLng(p_objValues("IDMDTE").ToString))
                m_CmdBat.CommandText = m_sSQL.ToString
                m_sSQL.Remove(0, m_sSQL.Length)
                m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ElseIf p_objValues("PDFFILE") IsNot Nothing Then
                ' File.Open with FileMode.Open throws if the path does not exist. The Finally
                ' closes the reader if any later step fails.
                m_oPdfReader = New BinaryReader(File.Open(p_objValues("PDFFILE").ToString, FileMode.Open))
                ' The length is cast to Integer, so the whole file must fit in one byte array;
                ' CInt throws above Integer.MaxValue bytes. An empty file leaves the row
                ' untouched, and the reader is still closed below.
                m_lngFicLen = CInt(m_oPdfReader.BaseStream.Length)
                'Update le champ pdf dans la table mandat
                If m_lngFicLen > 0 Then
                    ' The ? placeholder is bound to the binary PDF parameter appended just before
                    ' Execute, so the file bytes never go into the SQL text.
                    m_sSQL.Append("UPDATE MDTMASTER SET PDF = ? , ID_LAST_ACTION = 10, STATUS = 8 ")
                    If p_objValues("DATESIGN") Is Nothing Then
                        m_sSQL.Append(",DATE_SIGN=NULL")
                    Else
                        m_sSQL.Append(",DATE_SIGN={ts '")
                        ' DATESIGN is split on "/" and rebuilt as an ODBC {ts 'yyyy-mm-dd
                        ' 00:00:00'} literal. Part 2 is always the year. Fewer than three parts
                        ' makes the index access throw.
                        m_dateArray = p_objValues("DATESIGN").ToString.Split(New Char() {"/"c})
                        m_sSQL.Append(m_dateArray(2))
                        m_sSQL.Append("-")
                        ' With thread locale 1033 the input is read as month/day/year; with any
                        ' other locale it is read as day/month/year. One-digit parts are
                        ' zero-padded. Example: "7/3/Y" gives Y-07-03 under 1033 and Y-03-07
                        ' otherwise.
                        If GetThreadLocale() = 1033 Then
                            If m_dateArray(0).Length = 1 Then m_sSQL.Append("0")
                            m_sSQL.Append(m_dateArray(0))
                            m_sSQL.Append("-")
                            If m_dateArray(1).Length = 1 Then m_sSQL.Append("0")
                            m_sSQL.Append(m_dateArray(1))
                        Else
                            If m_dateArray(1).Length = 1 Then m_sSQL.Append("0")
                            m_sSQL.Append(m_dateArray(1))
                            m_sSQL.Append("-")
                            If m_dateArray(0).Length = 1 Then m_sSQL.Append("0")
                            m_sSQL.Append(m_dateArray(0))
                        End If
                        m_sSQL.Append(" 00:00:00'}")
                    End If

                    If p_objValues("DATESIGNWHERE") Is Nothing Then
                        m_sSQL.Append(",DATE_SIGN_WHERE=NULL")
                    Else
                        m_sSQL.Append(",DATE_SIGN_WHERE=N'")
                        m_sSQL.Append(p_objValues("DATESIGNWHERE").ToString.Replace("'", "''"))
                        m_sSQL.Append("'")
                    End If
                    m_sSQL.Append(", VUNAME_LAST_ACTION = '")
                    m_sSQL.Append(If(User_Name, "").Replace("'", "''"))
                    m_sSQL.Append("'")
                    m_sSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                    m_sSQL.Append(FullUser_Name.Replace("'", "''"))
                    m_sSQL.Append("'")
                    m_sSQL.Append(" WHERE IDMANDAT = ")
                    m_sSQL.Append(CLng(p_objValues("IDMDTE").ToString))
                    m_CmdBat.CommandText = m_sSQL.ToString
                    ' ReadBytes reads the whole stream at once. The parameter size equals the file
                    ' length, so the full content is sent.
                    m_CmdBat.Parameters.Append(m_CmdBat.CreateParameter("PDF", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, m_lngFicLen, m_oPdfReader.ReadBytes(m_lngFicLen)))
                    m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    m_sSQL.Remove(0, m_sSQL.Length)
                    ' The PDF parameter is removed after use, so the command carries no stale
                    ' parameter if it is executed again.
                    m_CmdBat.Parameters.Delete("PDF")
                End If

                m_oPdfReader.Close()
                m_oPdfReader = Nothing
            End If

            m_CmdBat = Nothing
            m_CnxBat.Close()
            m_CnxBat = Nothing
            Exit Sub
        Catch Ex As Exception
            Call FreeDbContext(Nothing, m_CmdBat, m_CnxBat)
            ' Only the first error raised while WriteStackTrace is False carries the stack trace,
            ' wrapped in an HTML comment. The flag is then set, so later errors carry just the
            ' message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61034]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61034]" & Ex.Message)
            End If
        Finally
            m_sSQL = Nothing
            If m_oPdfReader IsNot Nothing Then m_oPdfReader.Close()
            m_oPdfReader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the PDF column of each MDTMASTER row where it is null, either by generating the file
    ''' or by downloading it from URLGEN. Returns how many rows completed without an exception.
    ''' Per-row failures do not stop the loop; they are prepended to p_strWarning. Errors outside
    ''' the loop are re-raised with the 61031 prefix.
    ''' </summary>
    Public Function ImplInsertPdfBatch(ByRef p_strWarning As String) As Integer
        Dim m_sSQL As New Text.StringBuilder("", 512)
        Dim m_CnxBat As New ADODB.Connection
        Dim m_CmdBat As New ADODB.Command
        Dim m_RcdSet As ADODB.Recordset = Nothing
        Dim m_aRows As Array
        Dim m_iLoop As Integer
        Dim m_sPdfFile As String = ""
        Dim m_sPdfFileFed As String = ""
        Dim m_oPdfReader As BinaryReader = Nothing
        Dim m_lngFicLen As Integer
        Dim m_lngMdtCount As Integer
        Dim m_oWebClient As New WebClient

        ImplInsertPdfBatch = 0
        Try
            Call InitCommand(m_CmdBat, True)

            'connexion une seule fois à la base
            m_CnxBat.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_CnxBat.Open(Dsn_Fi)
            InitConnection(m_CnxBat)
            m_CmdBat.ActiveConnection = m_CnxBat

            ' The warning string is reset on each call, so it only describes rows from this run.
            p_strWarning = ""
            m_lngMdtCount = 0
            'récupération des mandats sans pdf
            m_sSQL.Append("SELECT IDMANDAT,VPNAME,URLGEN FROM MDTMASTER WHERE MDTMASTER.PDF IS NULL")
            m_CmdBat.CommandText = m_sSQL.ToString
            m_sSQL.Remove(0, m_sSQL.Length)
            ' The rows are copied out and the recordset is closed before the loop starts issuing
            ' UPDATE commands on the same connection.
            m_RcdSet = m_CmdBat.Execute
            If m_RcdSet.EOF = False Then
                ' GetRows returns a two-dimensional array indexed (field, row). Field 0 is
                ' IDMANDAT, 1 is VPNAME and 2 is URLGEN, so GetLength(1) is the row count.
                m_aRows = m_RcdSet.GetRows
                m_RcdSet.Close()
                m_RcdSet = Nothing

                'boucle sur tous les mandats
                For m_iLoop = 0 To m_aRows.GetLength(1) - 1
                    ' Each row has its own Try, so a failed mandate is recorded in the warning and
                    ' the loop moves on to the next one.
                    Try
                        ' A null or empty URLGEN means the PDF is generated locally. Any other
                        ' value is treated as a download address.
                        If m_aRows.GetValue(2, m_iLoop) Is DBNull.Value OrElse String.IsNullOrEmpty(m_aRows.GetValue(2, m_iLoop).ToString) Then
                            'création du pdf
                            Entity_Name = m_aRows.GetValue(1, m_iLoop).ToString
                            ' Entity_Name is overwritten with each row's VPNAME before this call,
                            ' and it keeps the last processed row's value after the loop. After
                            ' the call, a non-empty m_sPdfFile is stored in the row and deleted; a
                            ' non-empty m_sPdfFileFed is only deleted.
                            Call m_CreatePdf(m_sPdfFile, m_sPdfFileFed, m_aRows.GetValue(0, m_iLoop).ToString, m_CmdBat)
                            If Not String.IsNullOrEmpty(m_sPdfFile) Then
                                m_oPdfReader = New BinaryReader(File.Open(m_sPdfFile, FileMode.Open))
                                m_lngFicLen = CInt(m_oPdfReader.BaseStream.Length)
                                If m_lngFicLen > 0 Then
                                    ' ID_LAST_ACTION becomes 17 in both the generated and the
                                    ' downloaded case. STATUS is not changed here.
                                    m_sSQL.Append("UPDATE MDTMASTER SET PDF = ? , ID_LAST_ACTION = 17 WHERE IDMANDAT = ")
                                    m_sSQL.Append(m_aRows.GetValue(0, m_iLoop).ToString)
                                    m_CmdBat.CommandText = m_sSQL.ToString
                                    m_CmdBat.Parameters.Append(m_CmdBat.CreateParameter("PDF", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, m_lngFicLen, m_oPdfReader.ReadBytes(m_lngFicLen)))
                                    m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                    m_sSQL.Remove(0, m_sSQL.Length)
                                    m_CmdBat.Parameters.Delete("PDF")
                                End If
                                m_oPdfReader.Close()
                                m_oPdfReader = Nothing
                                File.Delete(m_sPdfFile)
                            End If
                            If Not String.IsNullOrEmpty(m_sPdfFileFed) Then
                                File.Delete(m_sPdfFileFed)
                            End If
                        Else
                            ' The download target is a temporary path built from the system temp
                            ' folder and the mandate id.
                            m_sPdfFile = Get_TempFileName(Path.GetTempPath, "mdte" & m_aRows.GetValue(0, m_iLoop).ToString, "pdf")
                            'Téléchargement du pdf
                            If Not m_IsHttpUrl(m_aRows.GetValue(2, m_iLoop).ToString) Then Throw New ArgumentException("URLGEN")
                            ' A URLGEN that m_IsHttpUrl rejects throws ArgumentException("URLGEN")
                            ' before any download. The row Catch turns that into a warning for the
                            ' mandate.
                            m_oWebClient.DownloadFile(m_aRows.GetValue(2, m_iLoop).ToString, m_sPdfFile)
                            m_oPdfReader = New BinaryReader(File.Open(m_sPdfFile, FileMode.Open))
                            m_lngFicLen = CInt(m_oPdfReader.BaseStream.Length)
                            If m_lngFicLen > 0 Then
                                m_sSQL.Append("UPDATE MDTMASTER SET PDF = ? , ID_LAST_ACTION = 17 WHERE IDMANDAT = ")
                                m_sSQL.Append(m_aRows.GetValue(0, m_iLoop).ToString)
                                m_CmdBat.CommandText = m_sSQL.ToString
                                m_CmdBat.Parameters.Append(m_CmdBat.CreateParameter("PDF", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, m_lngFicLen, m_oPdfReader.ReadBytes(m_lngFicLen)))
                                m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                m_sSQL.Remove(0, m_sSQL.Length)
                                m_CmdBat.Parameters.Delete("PDF")
                            End If
                            m_oPdfReader.Close()
                            m_oPdfReader = Nothing
                            ' The temporary file is deleted once its bytes are stored. The row
                            ' Catch also deletes it when a step fails.
                            File.Delete(m_sPdfFile)
                        End If
                        ' The count includes rows whose file was empty or not produced. Those rows
                        ' finish without an exception even though no UPDATE ran.
                        m_lngMdtCount += 1
                    Catch Ex As Exception
                        If m_oPdfReader IsNot Nothing Then
                            m_oPdfReader.Close()
                            m_oPdfReader = Nothing
                        End If
                        If File.Exists(m_sPdfFile) Then
                            File.Delete(m_sPdfFile)
                        End If
                        ' Cleanup after a failed row: the SQL buffer is emptied, and any PDF
                        ' parameter still attached is removed by walking the collection backwards.
                        ' The next row's command therefore starts with no parameter.
                        m_sSQL.Remove(0, m_sSQL.Length)
                        For m_iPrm As Integer = m_CmdBat.Parameters.Count - 1 To 0 Step -1
                            If m_CmdBat.Parameters(m_iPrm).Name = "PDF" Then m_CmdBat.Parameters.Delete("PDF")
                        Next
                        ' New warnings go in front of older ones, separated by "$;$". Example:
                        ' failures on mandates 5 then 8 give "[Mandat:8] msg8$;$[Mandat:5]
                        ' msg5$;$".
                        p_strWarning = "[Mandat:" & m_aRows.GetValue(0, m_iLoop).ToString & "] " & Ex.Message & "$;$" & p_strWarning
                    End Try
                Next
            Else
                ' No row lacks a PDF, so the recordset is closed and the function returns 0.
                m_RcdSet.Close()
                m_RcdSet = Nothing
            End If

            m_CmdBat = Nothing
            m_CnxBat.Close()
            m_CnxBat = Nothing
            ImplInsertPdfBatch = m_lngMdtCount
            Exit Function
        Catch Ex As Exception
            Call FreeDbContext(m_RcdSet, m_CmdBat, m_CnxBat)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61031]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61031]" & Ex.Message)
            End If
        Finally
            m_sSQL = Nothing
            m_sPdfFile = Nothing
            m_sPdfFileFed = Nothing
            m_oPdfReader = Nothing
            m_oWebClient = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies one MDTMASTER row into MDTMASTERHST as a history entry with action 20, the current
    ''' user names and the current time. Only a row with STATUS 7 that belongs to Entity_Name is
    ''' copied. Otherwise the INSERT affects no row and no error is raised.
    ''' </summary>
    Public Sub ImplTraceRelance(ByVal p_strIdMandat As String)
        Dim m_sSQL As New Text.StringBuilder("", 1024)
        Dim m_CnxBat As New ADODB.Connection
        Dim m_CmdBat As New ADODB.Command
        Try
            Call InitCommand(m_CmdBat, True)

            'connexion une seule fois à la base
            m_CnxBat.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_CnxBat.Open(Dsn_Fi)
            InitConnection(m_CnxBat)
            m_CmdBat.ActiveConnection = m_CnxBat

            'Vérification de l'accès à la table
            If IsMdtAccess(Entity_Name, m_CmdBat, "MASTERMDTE") = False Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' INSERT ... SELECT copies the listed columns, PDF included, entirely inside the
            ' database. The user names, the empty motive, {fn now()} and 20 fill the history-only
            ' columns in the same order as the target column list.
            m_sSQL.Append("INSERT INTO MDTMASTERHST (REFERENCE,SCHEMASDD,IDICS,PAYE,PAYEUR,PAYEUR_EMAIL" & _
                ",DATE_SIGN,DATE_SIGN_WHERE" & _
                ",RECURRENCE,DATE_MIGR_FLAG,DATE_MIGR" & _
                ",CNT_NUM_ID,CNT_DESC,CNT_ID_DEB" & _
                ",CNT_DEB_PAY_FOR_NAME,CNT_DEB_PAY_FOR_ID,CNT_CREAN_PAY_FOR_NAME,CNT_CREAN_PAY_FOR_ID" & _
                ",INFO_CPLT_BACK,INFO_CPLT_OTHER,INFO_CPLT_LANG,PDF,STATUS,VUNAME,FULLVUNAME,MOTIF_LAST_MODIF,DATE_TIME_CREA,VPNAME,SOURCE,ID_ACTION" & _
                ",IDMANDAT ) " & _
                "SELECT REFERENCE,SCHEMASDD,IDICS,PAYE,PAYEUR,PAYEUR_EMAIL" & _
                ",DATE_SIGN,DATE_SIGN_WHERE" & _
                ",RECURRENCE,DATE_MIGR_FLAG,DATE_MIGR" & _
                ",CNT_NUM_ID,CNT_DESC,CNT_ID_DEB" & _
                ",CNT_DEB_PAY_FOR_NAME,CNT_DEB_PAY_FOR_ID,CNT_CREAN_PAY_FOR_NAME,CNT_CREAN_PAY_FOR_ID" & _
                ",INFO_CPLT_BACK,INFO_CPLT_OTHER,INFO_CPLT_LANG,PDF,STATUS,'")
            ' Doubling quotes keeps names with apostrophes inside their literals. A Nothing user
            ' name becomes an empty string.
            m_sSQL.Append(If(User_Name, "").Replace("'", "''"))
            m_sSQL.Append("','")
            m_sSQL.Append(FullUser_Name.Replace("'", "''"))
            m_sSQL.Append("'," & _
                "''," & _
                "{fn now()}," & _
                "VPNAME,SOURCE,20,IDMANDAT FROM MDTMASTER ")
            m_sSQL.Append(" WHERE MDTMASTER.IDMANDAT = ")
            ' CLng makes a non-numeric id throw before the statement is sent.
            m_sSQL.Append(CLng(p_strIdMandat))
            m_sSQL.Append(" AND STATUS = 7 AND MDTMASTER.VPNAME = '")
            m_sSQL.Append(If(Entity_Name, "").Replace("'", "''"))
            m_sSQL.Append("' ")
            m_CmdBat.CommandText = m_sSQL.ToString
            m_sSQL.Remove(0, m_sSQL.Length)
            m_CmdBat.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            m_CmdBat = Nothing
            m_CnxBat.Close()
            m_CnxBat = Nothing
            Exit Sub
        Catch Ex As Exception
            Call FreeDbContext(Nothing, m_CmdBat, m_CnxBat)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61031]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61031]" & Ex.Message)
            End If
        Finally
            m_sSQL = Nothing
        End Try
    End Sub

    'FONCTION POUR LANCER LA FONCTION DE PASSAGE DU MANDAT SIGNE EN ATTENTE DE RAPPEL BAS CORE
    ' QUI VA LIBERER LE MANDAT POUR QU'IL SOIT TRAITE PAR BAS CORE
    Public Function ImplBasCoreToB2B(ByRef p_objValues As REQUESTDATA, ByRef p_blnGoAsyncMode As Boolean, ByVal p_blnAsyncMode As Boolean) As String
        ' Reads four request values and asks goAsyncMode whether the work must be deferred. If
        ' not, it runs m_RunBasCoreToB2B on batches of mandate ids inside one transaction and
        ' returns the text gathered in m_sResults. When the work is deferred, p_blnGoAsyncMode
        ' comes back True and the result is an empty string.
        Dim m_strNbRef As String
        Dim m_strNbRefRmv As String
        Dim m_strNbRefRefAll As String
        Dim m_strNbRefRefRq As String
        Dim m_aNbRef() As String = Nothing
        Dim m_lngLoop As Integer
        Dim i As Integer

        Dim m_CnxBat As New ADODB.Connection
        Dim m_CmdBat As New ADODB.Command
        Dim m_sResults As New Text.StringBuilder("", 4096)
        Dim m_sMdtOkForProcessing As New Text.StringBuilder("", 3072)
        ' Stays 0 unless BeginTrans runs. The error path passes it to FreeDbContext together with
        ' the command and connection.
        Dim m_lngBeginTrans As Integer = 0
        Dim m_sUpdateCommand As New Text.StringBuilder("", 512)
        ImplBasCoreToB2B = ""

        Try

            'On verifie si on peut passer le traitement en mode asynchrone Debut
            p_blnGoAsyncMode = False
            'traduction des paramétres d'entrée
            m_strNbRef = p_objValues("NB_REF").ToString
            m_strNbRefRmv = p_objValues("NB_REF_RMV").ToString
            ' NB_REF_ALL is trimmed because it is compared exactly with "ALL" below.
            m_strNbRefRefAll = p_objValues("NB_REF_ALL").ToString.Trim
            m_strNbRefRefRq = p_objValues("NB_REF_RQ").ToString

            Call InitCommand(m_CmdBat, False)

            'connexion une seule fois à la base
            m_CnxBat.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' When Dsn_FiType is 1, the isolation level is set before Open, so the transaction
            ' begun below reads uncommitted data.
            If Dsn_FiType = 1 Then
                m_CnxBat.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            m_CnxBat.Open(Dsn_Fi)
            InitConnection(m_CnxBat)
            m_CmdBat.ActiveConnection = m_CnxBat

            'Vérification de l'accès à la table
            If IsMdtAccess(Entity_Name, m_CmdBat, "MASTERMDTE") = False Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            'Si le volume de contrats est supérieur au seuil, 
            'on bascule le traitement en mode asynchrone et
            'c'est le serveur de sérialize qui génère les pdf
            'et si ok met a jour le status = envoi de ligne fic courant
            If goAsyncMode(m_strNbRefRefAll, m_strNbRefRefRq, m_strNbRefRmv, _
                           m_strNbRef, m_sMdtOkForProcessing, m_aNbRef, _
                           m_CmdBat, "MDTMASTER", "MDTMASTER.IDMANDAT", "", False) Then
                ' goAsyncMode receives the request values and the buffers that the synchronous
                ' code reads afterwards. m_aNbRef is Nothing until then, and the non-ALL branch
                ' depends on it being filled. Deferral is only requested when the caller is not
                ' already asynchronous; with p_blnAsyncMode True the work runs here even when
                ' goAsyncMode returns True.
                If p_blnAsyncMode = False Then p_blnGoAsyncMode = True
            End If
            'On verifie si on peut passer le traitement en mode asynchrone Fin

            If p_blnGoAsyncMode = False Then

                'démarrage transaction
                m_lngBeginTrans = m_CnxBat.BeginTrans
                ' For "ALL", a single call covers every id in NB_REF_RQ for the current entity. It
                ' leaves out the ids already held in m_sMdtOkForProcessing.
                If String.Compare(m_strNbRefRefAll, "ALL") = 0 Then
                    m_sUpdateCommand.Append(" AND MDTMASTER.VPNAME = '")
                    m_sUpdateCommand.Append(If(Entity_Name, "").Replace("'", "''"))
                    m_sUpdateCommand.Append("' AND MDTMASTER.IDMANDAT IN (")
                    m_sUpdateCommand.Append(m_ToIdList(m_strNbRefRefRq))
                    m_sUpdateCommand.Append(") ")
                    ' The StringBuilder length is used as a Boolean, so any non-zero length adds
                    ' the NOT IN clause.
                    If m_sMdtOkForProcessing.Length Then
                        m_sUpdateCommand.Append(" AND MDTMASTER.IDMANDAT NOT IN (")
                        m_sUpdateCommand.Append(m_sMdtOkForProcessing.ToString)
                        m_sUpdateCommand.Append(")")
                    End If
                    ' m_sUpdateCommand is passed as a WHERE fragment starting with " AND".
                    ' m_RunBasCoreToB2B adds its output to m_sResults.
                    Call m_RunBasCoreToB2B(m_sUpdateCommand, m_CmdBat, m_sResults)
                Else
                    ' Index 0 of m_aNbRef is skipped. Each later entry is read as "key=ids", and
                    ' only the text after the first "=" is kept. Example: "K=12, 7" gives i = 1
                    ' and Substring(2, 5) = "12, 7", which m_ToIdList turns into "12,7". An entry
                    ' with no "=" gives i = -1, so the whole entry is used.
                    For m_lngLoop = 1 To m_aNbRef.GetLength(0) - 1
                        i = m_aNbRef(m_lngLoop).IndexOf("="c)
                        ' Text already in m_sMdtOkForProcessing when the loop starts is kept and
                        ' joined into the first batch.
                        If m_sMdtOkForProcessing.Length = 0 Then
                            m_sMdtOkForProcessing.Append(m_ToIdList(m_aNbRef(m_lngLoop).Substring(i + 1, m_aNbRef(m_lngLoop).Length - 1 - i)))
                        Else
                            m_sMdtOkForProcessing.Append(",")
                            m_sMdtOkForProcessing.Append(m_ToIdList(m_aNbRef(m_lngLoop).Substring(i + 1, m_aNbRef(m_lngLoop).Length - 1 - i)))
                        End If
                        ' A batch is flushed once the id list passes 2500 characters, or at the
                        ' last entry, which keeps each IN list near that size. A single long entry
                        ' can still push a batch well past it.
                        If m_sMdtOkForProcessing.Length > 2500 OrElse m_lngLoop = m_aNbRef.GetLength(0) - 1 Then

                            'mise à jour des mdts récupérés précédemment
                            m_sUpdateCommand.Append(" AND MDTMASTER.VPNAME = '")
                            m_sUpdateCommand.Append(If(Entity_Name, "").Replace("'", "''"))
                            m_sUpdateCommand.Append("' AND MDTMASTER.IDMANDAT IN (")
                            m_sUpdateCommand.Append(m_sMdtOkForProcessing.ToString)
                            m_sUpdateCommand.Append(") ")
                            Call m_RunBasCoreToB2B(m_sUpdateCommand, m_CmdBat, m_sResults)
                            ' Both buffers are cleared after each flush, so the next batch starts
                            ' with a fresh filter and id list.
                            m_sUpdateCommand.Remove(0, m_sUpdateCommand.Length)
                            m_sMdtOkForProcessing.Remove(0, m_sMdtOkForProcessing.Length)
                        End If
                    Next
                End If
                ' The commit runs once, after all batches. An exception in any batch skips it and
                ' goes to the Catch with the open transaction level.
                m_CnxBat.CommitTrans()
            End If

            m_CmdBat = Nothing
            m_CnxBat.Close()
            m_CnxBat = Nothing
            ' Returns what m_RunBasCoreToB2B collected. When processing was deferred, this is
            ' empty.
            ImplBasCoreToB2B = m_sResults.ToString
            Exit Function
        Catch Ex As Exception
            ' The error is re-raised with the 61035 prefix after the context is released.
            Call FreeDbContext(Nothing, m_CmdBat, m_CnxBat, m_lngBeginTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[61035]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61035]" & Ex.Message)
            End If
        Finally
            m_sMdtOkForProcessing = Nothing
            m_sResults = Nothing
            m_sUpdateCommand = Nothing
            m_strNbRef = Nothing
            m_strNbRefRmv = Nothing
            m_strNbRefRefAll = Nothing
            m_strNbRefRefRq = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalises a comma-separated id list. Each non-blank token goes through CLng, which throws
    ''' on non-numeric text and drops spaces and leading zeros, so " 12,007" gives "12,7". Blank
    ''' tokens are kept, so "1,,2" stays "1,,2". An empty or Nothing input returns "".
    ''' </summary>
    Private Function m_ToIdList(ByVal p_strIds As String) As String
        Dim m_aIds() As String = If(p_strIds, "").Split(","c)
        For m_iIdx As Integer = 0 To m_aIds.Length - 1
            If m_aIds(m_iIdx).Trim.Length > 0 Then m_aIds(m_iIdx) = CLng(m_aIds(m_iIdx)).ToString
        Next
        Return String.Join(",", m_aIds)
    End Function


End Class
