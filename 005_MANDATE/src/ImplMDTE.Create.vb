Imports ADODB
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Globalization
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class ImplMDTE
    Inherits BASE

    'OBJET : CREER UN MANDAT
    Public Sub ImplCreate(ByRef p_oValues As REQUESTDATA, Optional ByVal p_blnToDo As Boolean = True, Optional ByVal p_oCmd As Command = Nothing)
        ' Builds one INSERT into MDTMASTER, then finds the generated IDMANDAT, completes the
        ' reference, stores a PDF copy and, in own-context mode, writes the beneficiary. With
        ' p_blnToDo True the method opens its own connection and transaction, checks access and
        ' commits at the end. With False it runs every statement on the caller's p_oCmd, leaves
        ' the transaction to the caller and writes REF, STATUS and IDMANDAT back into p_oValues.
        Dim oCn As Connection = New ConnectionClass()
        Dim oCmd As Command = New CommandClass()
        Dim sb As StringBuilder = New StringBuilder("", 4096)
        Dim oRs As Recordset
        Dim lngIdMandat As Long = 0
        Dim iTransLevel As Integer = 0
        Dim sDate() As String

        Dim oFile As BinaryReader = Nothing

        Dim iLen As Integer
        Dim sDateTimeCrea As String
        Dim sRandom As String
        Dim dtDateTimeCrea As New DateTime
        Dim oRandon As New Random
        Dim blnCalCulRum As Boolean = False
        Dim strFilePdf As String = ""
        Dim strFileNamej As String = ""
        Try

            If p_blnToDo Then

                ' Création d'une connection et d'une commande
                InitCommand(oCmd, True)

                ' Ouvrir la connection
                oCn.CursorLocation = CursorLocationEnum.adUseClient
                oCn.Open(Dsn_Fi)

                ' Initialiser la connection
                InitConnection(oCn)

                ' Debuter une transaction
                iTransLevel = oCn.BeginTrans()

                oCmd.ActiveConnection = oCn

                ' Controle d'accès à la table  MDTE 
                If Not IsMdtAccess(Entity_Name, oCmd, "MASTERMDTE") Then
                    ' The access check on the master table is made only in own-context mode; in
                    ' caller mode this method does not make it.
                    Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
                End If
            End If
            ' The creation time and the random value together tag the inserted row, so the SELECTs
            ' after the INSERT can find its generated IDMANDAT.
            dtDateTimeCrea = DateTime.Now
            ' Yields an ODBC timestamp escape of the form {ts 'yyyy-MM-dd HH:mm:ss'}. The
            ' invariant format info keeps the separators fixed whatever the thread culture, and
            ' the same literal is reused in the WHERE clauses below.
            sDateTimeCrea = dtDateTimeCrea.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            ' Masking the hash code with Integer.MaxValue clears the sign bit, so Next gets a
            ' non-negative upper bound. The result runs from 0 to one below that bound, and is 0
            ' when the bound is 0.
            sRandom = oRandon.Next(oRandon.GetHashCode And Integer.MaxValue).ToString()

            sb.Append("INSERT INTO MDTMASTER (REFERENCE,SCHEMASDD,IDICS,PAYE,PAYEUR,PAYEUR_EMAIL,PAYEUR_TELEPHONE,DATE_SIGN,DATE_SIGN_WHERE,RECURRENCE,DATE_MIGR_FLAG,DATE_MIGR,CNT_NUM_ID,CNT_DESC,CNT_ID_DEB,CNT_DEB_PAY_FOR_NAME,CNT_DEB_PAY_FOR_ID,CNT_CREAN_PAY_FOR_NAME,CNT_CREAN_PAY_FOR_ID,URLGEN,INFO_CPLT_BACK,INFO_CPLT_OTHER,INFO_CPLT_LANG,STATUS,DATE_TIME_CREA,RANDOM,VUNAME_CREA,FULLVUNAME_CREA,VUNAME_LAST_ACTION,FULLVUNAME_LAST_ACTION,VPNAME,ID_LAST_ACTION) values (")

            ' The reference is computed by m_CalCulRum only when CALRUM is exactly "OK" (ordinal,
            ' case-sensitive); any other value, or no value, uses REF as supplied.
            If Not p_oValues("CALRUM") Is Nothing Then
                If String.Compare(p_oValues("CALRUM").ToString(), "OK") = 0 Then
                    blnCalCulRum = True
                End If
            End If
            If blnCalCulRum Then
                'réf unique
                If p_blnToDo Then
                    sb.Append("N'")
                    ' In own-context mode the computed reference goes straight into the SQL. In
                    ' caller mode it is also kept in REF, so the token replacement at the end of
                    ' the method can update it.
                    sb.Append(m_CalCulRum(p_oValues, dtDateTimeCrea, oCmd).Replace("'", "''"))
                    sb.Append("'")
                Else
                    p_oValues("REF") = m_CalCulRum(p_oValues, dtDateTimeCrea, p_oCmd)
                    sb.Append("N'")
                    sb.Append(p_oValues("REF").ToString().Replace("'", "''"))
                    sb.Append("'")
                End If
            ElseIf p_oValues("REF") Is Nothing Then
                ' A missing REF is stored as a single space rather than NULL.
                sb.Append("' '")
            Else
                ' Text values are wrapped as N'...' with single quotes doubled, so O'Neil is sent
                ' as N'O''Neil'.
                sb.Append("N'")
                sb.Append(p_oValues("REF").ToString().Replace("'", "''"))
                sb.Append("'")
            End If
            sb.Append(",")

            'SCHEMASDD
            If p_oValues("SCHEMA") Is Nothing Then sb.Append("NULL") Else sb.Append(m_SqlInteger(p_oValues("SCHEMA").ToString()))
            sb.Append(",")
            'IDICS
            If p_oValues("ICS") Is Nothing Then sb.Append("NULL") Else sb.Append(m_SqlInteger(p_oValues("ICS").ToString()))
            sb.Append(",")
            'PAYE
            If p_oValues("CREAN") Is Nothing Then sb.Append("' '") Else sb.Append("N'" & p_oValues("CREAN").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'PAYEUR
            If p_oValues("PAYEUR") Is Nothing Then sb.Append("' '") Else sb.Append("N'" & p_oValues("PAYEUR").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'PAYEUR_EMAIL
            If p_oValues("PAYEUR_EMAIL") Is Nothing Then sb.Append("null") Else sb.Append("N'" & p_oValues("PAYEUR_EMAIL").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'PAYEUR_TELEPHONE
            If p_oValues("PAYEUR_TELEPHONE") Is Nothing Then sb.Append("null") Else sb.Append("N'" & p_oValues("PAYEUR_TELEPHONE").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'DATE_SIGN
            If p_oValues("DATESIGN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues("DATESIGN").ToString) Then
                ' An absent or empty DATESIGN gives NULL. Otherwise the value must split on '/'
                ' into at least three parts, or the indexing below throws.
                sb.Append("NULL")
            Else
                sb.Append("{ts '")
                ' Each part passes through m_SqlInteger, which drops leading zeros, so "07"
                ' becomes "7"; it is padded back to two digits below.
                sDate = p_oValues("DATESIGN").ToString().Split(New Char() {"/"c})
                For i As Integer = 0 To sDate.Length - 1
                    sDate(i) = m_SqlInteger(sDate(i))
                Next
                ' The year is always the third part.
                sb.Append(sDate(2))
                sb.Append("-")
                ' Under the en-US thread locale the input is read as month/day/year, otherwise as
                ' day/month/year. For example, "3/7/2000" becomes 2000-03-07 in en-US and
                ' 2000-07-03 elsewhere.
                If GetThreadLocale() = 1033 Then

                    If sDate(0).Length = 1 Then sb.Append("0")
                    sb.Append(sDate(0))
                    sb.Append("-")
                    If sDate(1).Length = 1 Then sb.Append("0")
                    sb.Append(sDate(1))
                Else
                    If sDate(1).Length = 1 Then sb.Append("0")
                    sb.Append(sDate(1))
                    sb.Append("-")
                    If sDate(0).Length = 1 Then sb.Append("0")
                    sb.Append(sDate(0))
                End If

                ' The time is fixed at midnight, so only the calendar day is stored.
                sb.Append(" 00:00:00'}")
            End If
            sb.Append(",")
            'DATE_SIGN_WHERE
            If p_oValues("DATESIGNWHERE") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("DATESIGNWHERE").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'RECURRENCE
            If p_oValues("TYPERECUR") Is Nothing Then sb.Append("NULL") Else sb.Append(m_SqlInteger(p_oValues("TYPERECUR").ToString()))
            sb.Append(",")
            'DATE_MIGR_FLAG
            If p_oValues("DATEMIGROPT") Is Nothing Then sb.Append("NULL") Else sb.Append(m_SqlInteger(p_oValues("DATEMIGROPT").ToString()))
            sb.Append(",")
            'DATE_MIGR
            If (p_oValues("DATEMIGR") Is Nothing OrElse String.IsNullOrEmpty(p_oValues("DATEMIGR").ToString)) OrElse p_oValues("DATEMIGROPT") Is Nothing Then
                sb.Append("NULL")
            Else
                If String.Compare(p_oValues("DATEMIGROPT").ToString(), "0") = 0 Then
                    sb.Append("NULL")
                Else
                    sb.Append("{ts '")
                    sDate = p_oValues("DATEMIGR").ToString().Split(New Char() {"/"c})
                    For i As Integer = 0 To sDate.Length - 1
                        sDate(i) = m_SqlInteger(sDate(i))
                    Next
                    sb.Append(sDate(2))
                    sb.Append("-")
                    If GetThreadLocale() = 1033 Then

                        If sDate(0).Length = 1 Then sb.Append("0")
                        sb.Append(sDate(0))
                        sb.Append("-")
                        If sDate(1).Length = 1 Then sb.Append("0")
                        sb.Append(sDate(1))
                    Else
                        If sDate(1).Length = 1 Then sb.Append("0")
                        sb.Append(sDate(1))
                        sb.Append("-")
                        If sDate(0).Length = 1 Then sb.Append("0")
                        sb.Append(sDate(0))
                    End If

                    sb.Append(" 00:00:00'}")
                End If

            End If
            sb.Append(",")
            'CNT_NUM_ID
            If p_oValues("CNTNUMID") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTNUMID").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'CNT_DESC
            If p_oValues("CNTDESC") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTDESC").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'CNT_ID_DEB
            If p_oValues("CNTIDDEB") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTIDDEB").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            ' CNT_DEB_PAY_FOR_NAME
            If p_oValues("CNTDEBPAYFORNAME") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTDEBPAYFORNAME").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            ' CNT_DEB_PAY_FOR_ID
            If p_oValues("CNTDEBPAYFORID") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTDEBPAYFORID").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            ' CNT_CREAN_PAY_FOR_NAME
            If p_oValues("CNTCREANPAYFORNAME") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTCREANPAYFORNAME").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            ' CNT_CREAN_PAY_FOR_ID
            If p_oValues("CNTCREANPAYFORID") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("CNTCREANPAYFORID").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'URLGEN
            If p_oValues("INFOURLDOC") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("INFOURLDOC").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'INFO_CPLT_BACK
            If p_oValues("INFOCPLTBACK") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("INFOCPLTBACK").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'INFO_CPLT_OTHER
            If p_oValues("INFOCPLTOTHER") Is Nothing Then sb.Append("NULL") Else sb.Append("N'" & p_oValues("INFOCPLTOTHER").ToString.Replace("'", "''") & "'")
            sb.Append(",")
            'INFO_CPLT_LANG
            If p_oValues("INFOCPLTLANG") Is Nothing Then sb.Append("NULL") Else sb.Append(m_SqlInteger(p_oValues("INFOCPLTLANG").ToString()))
            sb.Append(",")

            'STATUS
            If p_oValues("INCOMP") Is Nothing Then
                ' STATUS comes from m_GetStatusFromCycle for the CREA step unless INCOMP is "OK".
                ' These calls read ICS and convert SCHEMA, DATEMIGROPT and TYPERECUR with CType,
                ' so all four must be present, and the last three numeric, or the method fails
                ' before the INSERT runs.
                If p_blnToDo Then
                    sb.Append(m_GetStatusFromCycle(If(p_blnToDo, oCmd, p_oCmd), p_oValues("ICS").ToString(), "CREA", CType(p_oValues("SCHEMA").ToString(), Int32), CType(p_oValues("DATEMIGROPT").ToString(), Int32), 0, CType(p_oValues("TYPERECUR").ToString, Int32), "", "", "", "", "", "", "", "", "", ""))
                Else
                    ' Only in caller mode is the computed status kept in p_oValues("STATUS").
                    p_oValues("STATUS") = m_GetStatusFromCycle(If(p_blnToDo, oCmd, p_oCmd), p_oValues("ICS").ToString(), "CREA", CType(p_oValues("SCHEMA").ToString(), Int32), CType(p_oValues("DATEMIGROPT").ToString(), Int32), 0, CType(p_oValues("TYPERECUR").ToString, Int32), "", "", "", "", "", "", "", "", "", "")
                    sb.Append(p_oValues("STATUS").ToString)
                End If

            Else
                ' The INCOMP test is an exact, case-sensitive match on "OK".
                If String.Compare(p_oValues("INCOMP").ToString(), "OK") = 0 Then
                    'statut incomplet et reprise
                    sb.Append("3")
                Else
                    ' In this branch the status goes into the SQL only; STATUS in p_oValues is
                    ' left unchanged.
                    sb.Append(m_GetStatusFromCycle(If(p_blnToDo, oCmd, p_oCmd), p_oValues("ICS").ToString(), "CREA", CType(p_oValues("SCHEMA").ToString(), Int32), CType(p_oValues("DATEMIGROPT").ToString(), Int32), 0, CType(p_oValues("TYPERECUR").ToString, Int32), "", "", "", "", "", "", "", "", "", ""))
                End If

            End If
            sb.Append(",")

            'DATE_TIME_CREA
            sb.Append(sDateTimeCrea)
            sb.Append(",")

            'Random
            sb.Append(sRandom)
            ' The audit columns record the current user both as creator and as last actor, with
            ' the entity in VPNAME. The later UPDATEs use these same names to scope their WHERE
            ' clauses.
            sb.Append(",'")

            'VUNAME_CREA
            sb.Append(User_Name)
            sb.Append("',N'")

            'FULLVUNAME_CREA
            sb.Append(FullUser_Name.Replace("'", "''"))
            sb.Append("','")

            'VUNAME_LAST_ACTION
            sb.Append(User_Name)
            sb.Append("',N'")

            'FULLVUNAME_LAST_ACTION
            sb.Append(FullUser_Name.Replace("'", "''"))
            sb.Append("','")

            'VPNAME 
            sb.Append(Entity_Name)
            sb.Append("',")
            'ID_LAST_ACTION
            If p_blnToDo Then
                ' ID_LAST_ACTION depends on the mode: 13 when the method owns the transaction, 21
                ' on the caller's command. The UPDATEs below overwrite it with 18 and 17.
                sb.Append("13")
            Else
                sb.Append("21")
            End If
            sb.Append(")")
            ' Each statement goes to oCmd in own-context mode and to p_oCmd otherwise; the same
            ' switch repeats for every query below.
            If p_blnToDo Then
                oCmd.CommandText = sb.ToString
                oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            Else
                p_oCmd.CommandText = sb.ToString
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            End If
            ' The builder is emptied after each statement, so the next one starts from a blank
            ' buffer.
            sb.Remove(0, sb.Length)
            If blnCalCulRum Then
                ' The inserted row is found again by its creation timestamp and random value.
                ' Fields(0) is read without an EOF check, so this pair must match the row just
                ' inserted.
                sb.Append("SELECT IDMANDAT FROM MDTMASTER WHERE DATE_TIME_CREA = ")
                sb.Append(sDateTimeCrea)
                sb.Append(" AND RANDOM = ")
                sb.Append(sRandom)
                If p_blnToDo Then
                    oCmd.CommandText = sb.ToString
                    oRs = oCmd.Execute
                    lngIdMandat = CLng(oRs.Fields(0).Value)
                Else
                    p_oCmd.CommandText = sb.ToString
                    oRs = p_oCmd.Execute
                    lngIdMandat = CLng(oRs.Fields(0).Value)
                End If
                oRs.Close()

                sb.Remove(0, sb.Length)
                ' Replaces the token $000SEQ000$ in the stored reference with the new IDMANDAT,
                ' now that it is known. For example, a reference ABC$000SEQ000$ for mandate 42
                ' becomes ABC42.
                sb.Append("UPDATE MDTMASTER SET REFERENCE = replace(REFERENCE,N'$000SEQ000$',N'")
                sb.Append(lngIdMandat)
                ' The update is also limited to rows created by this user within this entity.
                sb.Append("'), ID_LAST_ACTION = 18 WHERE IDMANDAT = ")
                sb.Append(lngIdMandat)
                sb.Append(" AND VUNAME_CREA = '")
                sb.Append(User_Name)
                sb.Append("'")
                sb.Append(" AND VPNAME = '")
                sb.Append(Entity_Name)
                sb.Append("'")
                If p_blnToDo Then
                    oCmd.CommandText = sb.ToString
                    oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                Else
                    p_oCmd.CommandText = sb.ToString
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                End If
                sb.Remove(0, sb.Length)

            End If

            ' Without CALRUM the id has not been fetched yet, so the same lookup runs here. With
            ' CALRUM, lngIdMandat is already set and this block is skipped.
            If lngIdMandat = 0 Then
                sb.Append("SELECT IDMANDAT FROM MDTMASTER WHERE DATE_TIME_CREA = ")
                sb.Append(sDateTimeCrea)
                sb.Append(" AND RANDOM = ")
                sb.Append(sRandom)
                If p_blnToDo Then
                    oCmd.CommandText = sb.ToString
                    oRs = oCmd.Execute
                    lngIdMandat = CLng(oRs.Fields(0).Value)
                Else
                    p_oCmd.CommandText = sb.ToString
                    oRs = p_oCmd.Execute
                    lngIdMandat = CLng(oRs.Fields(0).Value)
                End If
                oRs.Close()

                sb.Remove(0, sb.Length)
            End If

            ' The beneficiary is written here only in own-context mode.
            If p_blnToDo Then
                '2/ DONNEUR D'ORDRE 
                Call m_UpdateBenef(True, True, oCmd, p_oValues, lngIdMandat.ToString)
            End If

            ' When INFOURLDOC is absent or empty, the PDF is produced by m_CreatePdf. Otherwise
            ' the document at that URL is downloaded into a temporary file.
            If p_oValues("INFOURLDOC") Is Nothing OrElse String.IsNullOrEmpty(p_oValues("INFOURLDOC").ToString()) Then
                'MANDAT SANS URL DOCUMENT PDF DE RECOPIE
                Call m_CreatePdf(strFilePdf, strFileNamej, lngIdMandat.ToString, If(p_blnToDo, oCmd, p_oCmd))
            Else
                Dim oClientWEB As New System.Net.WebClient
                Try
                    ' A URL that is not HTTP(S) raises ArgumentException, which the inner Catch
                    ' handles like a failed download.
                    If Not m_IsHttpUrl(p_oValues("INFOURLDOC").ToString()) Then Throw New ArgumentException("INFOURLDOC")
                    strFilePdf = Get_TempFileName(System.IO.Path.GetTempPath(), "mdte" & lngIdMandat.ToString, "pdf")


                    oClientWEB.DownloadFile(p_oValues("INFOURLDOC").ToString(), strFilePdf) 'le pdf téléchargé est stocké sous le nom et lea chemin d'accès spécifiés dans temp File Pdf 
                    Dim fileInfo As New FileInfo(strFilePdf)
                    ' A zero-length download counts as a failure: SELURLBASE is set to ERRORURL1,
                    ' the empty file is removed and m_CreatePdf is used instead.
                    If fileInfo.Length = 0 Then
                        'document pdf référencé non récupérable sur internet:
                        'mandat en statut en validation sans référence au document
                        p_oValues("SELURLBASE") = "ERRORURL1"
                        If File.Exists(strFilePdf) Then File.Delete(strFilePdf)
                        Call m_CreatePdf(strFilePdf, strFileNamej, lngIdMandat.ToString, If(p_blnToDo, oCmd, p_oCmd))
                    End If
                    oClientWEB = Nothing
                Catch ex As Exception
                    ' Any error in validation or download takes the same fallback as an empty
                    ' file. Creation goes on, and the failure shows only through SELURLBASE.
                    oClientWEB = Nothing
                    'document pdf référencé non récupérable sur internet:
                    'mandat en statut en validation sans référence au document
                    p_oValues("SELURLBASE") = "ERRORURL1"
                    If File.Exists(strFilePdf) Then File.Delete(strFilePdf)
                    Call m_CreatePdf(strFilePdf, strFileNamej, lngIdMandat.ToString, If(p_blnToDo, oCmd, p_oCmd))
                End Try
            End If

            ' Whatever file strFilePdf names at this point is read whole into memory and stored in
            ' the PDF column through the positional ? parameter. An empty file leaves the column
            ' untouched.
            If Not String.IsNullOrEmpty(strFilePdf) Then
                oFile = New BinaryReader(File.Open(strFilePdf, FileMode.Open))
                iLen = CInt(oFile.BaseStream.Length)
                If iLen > 0 Then

                    sb.Append("UPDATE MDTMASTER SET PDF = ? , ID_LAST_ACTION = 17 WHERE IDMANDAT = ")
                    sb.Append(lngIdMandat)
                    sb.Append(" AND VUNAME_CREA = '")
                    sb.Append(User_Name)
                    sb.Append("'")
                    sb.Append(" AND VPNAME = '")
                    sb.Append(Entity_Name)
                    sb.Append("'")
                    If p_blnToDo Then
                        'MANDAT AVEC DOCUMENT PDF RECOPIE
                        oCmd.CommandText = sb.ToString
                        ' The PDF parameter is deleted after execution because the same command
                        ' object runs later statements, here or in the caller.
                        oCmd.Parameters.Append(oCmd.CreateParameter("PDF", DataTypeEnum.adBinary, ParameterDirectionEnum.adParamInput, iLen, oFile.ReadBytes(iLen)))
                        oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        oCmd.Parameters.Delete("PDF")
                    Else
                        p_oCmd.CommandText = sb.ToString
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("PDF", DataTypeEnum.adBinary, ParameterDirectionEnum.adParamInput, iLen, oFile.ReadBytes(iLen)))
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        p_oCmd.Parameters.Delete("PDF")
                    End If
                    sb.Remove(0, sb.Length)
                End If
                ' The reader is closed before File.Delete so the file is no longer held open.
                oFile.Close()
                oFile = Nothing
                File.Delete(strFilePdf)
            End If

            ' strFileNamej is deleted only when non-empty; in this method it is only passed to
            ' m_CreatePdf.
            If Not String.IsNullOrEmpty(strFileNamej) Then File.Delete(strFileNamej)

            ' The commit comes only after the row, reference, beneficiary and PDF have been
            ' written, so an exception before this point never reaches it.
            If p_blnToDo Then
                oCn.CommitTrans()
                oCmd = Nothing
                oCn.Close()
                oCn = Nothing
            Else
                ' Caller mode reports the new id back and applies to REF the same token
                ' replacement that the UPDATE made in the database.
                p_oValues("IDMANDAT") = lngIdMandat.ToString
                If p_oValues("REF") IsNot Nothing Then p_oValues("REF") = p_oValues("REF").ToString.Replace("$000SEQ000$", lngIdMandat.ToString)
            End If
            Return

        Catch ex As Exception
            ' Database objects are released only when this method created them; in caller mode
            ' p_oCmd stays with the caller.
            If p_blnToDo Then
                FreeDbContext(oRs, oCmd, oCn, iTransLevel)
            End If
            ' With WriteStackTrace, only the first error raised this way carries its stack trace
            ' in an HTML comment; once the flag is set, later errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[61004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[61004]" & ex.Message)
            End If

        Finally
            sb = Nothing
            dtDateTimeCrea = Nothing
            oRandon = Nothing
            sDateTimeCrea = Nothing
            sRandom = Nothing
            ' Runs on success and on failure: the reader is closed and any leftover temporary PDF
            ' is deleted.
            If oFile IsNot Nothing Then oFile.Close()
            If Not String.IsNullOrEmpty(strFilePdf) AndAlso File.Exists(strFilePdf) Then File.Delete(strFilePdf)
            strFilePdf = Nothing
            strFileNamej = Nothing
            oFile = Nothing

        End Try


    End Sub

    ''' <summary>
    ''' Parses with the invariant culture and integer style, so " 12" and "-5" pass but "1.5" or
    ''' "abc" throw FormatException. The output is the canonical digits, so "007" gives "7".
    ''' </summary>
    Private Shared Function m_SqlInteger(ByVal p_sValue As String) As String
        Return Long.Parse(p_sValue, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Accepts only absolute URIs whose scheme is http or https; relative paths and file: or ftp:
    ''' URIs give False.
    ''' </summary>
    Private Shared Function m_IsHttpUrl(ByVal p_sUrl As String) As Boolean
        Dim oUri As Uri = Nothing
        Return Uri.TryCreate(p_sUrl, UriKind.Absolute, oUri) AndAlso (oUri.Scheme = Uri.UriSchemeHttp OrElse oUri.Scheme = Uri.UriSchemeHttps)
    End Function

End Class
