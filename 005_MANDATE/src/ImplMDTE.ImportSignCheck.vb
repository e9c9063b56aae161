Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports System.IO
Imports ADODB
Imports System.Text
Imports System.Xml
Imports System.Net

Partial Public Class ImplMDTE
    Inherits BASE


    'Used to record signing mandate
    Private Sub m_RecordSignMandat(ByRef p_oCmd As Command, _
                                        ByRef p_hwdRptRejectFile As StreamWriter, _
                                        ByRef p_blnSuccess As Boolean, _
                                        ByVal p_intI As Integer, _
                                        ByRef p_oHashMandatValue As Hashtable, _
                                        ByRef p_oHashMandatType As Hashtable, _
                                        ByRef p_iNbOfRej As Integer, _
                                        ByRef p_iNbOfMod As Integer, _
                                        ByRef p_oHashOptImp As Hashtable)

        Dim m_StrIDICS As String = Nothing

        Try
            ' The ICS key comes from the imported record before m_CtrlSignMandat replaces IDICS
            ' with the database value. A key with no entry in the option table falls back to the
            ' entry "0", so that entry must exist or the lookup on the next line throws and is
            ' raised as [61040].
            If Not p_oHashOptImp.ContainsKey(p_oHashMandatValue("IDICS").ToString) Then
                'Use default value ICS 
                m_StrIDICS = "0"
            Else
                m_StrIDICS = p_oHashMandatValue("IDICS").ToString
            End If

            ' The DBSIGN option of the chosen ICS must equal "1" exactly (String.Compare returns
            ' 0). Any other value, including an empty one, sends the record to the reject branch.
            If String.Compare(m_GetOptImpElement("DBSIGN", p_oHashOptImp(m_StrIDICS).ToString), "1") = 0 Then 'If signing mandate is authlorized in this ICS

                ' When DBSIGNACT is also "1", STATUS is set to "1" in the shared hashtable.
                ' m_ImpSignMandatInDatabase reads it later to run its second UPDATE, which moves
                ' the signed mandate straight to status 1.
                If String.Compare(m_GetOptImpElement("DBSIGNACT", p_oHashOptImp(m_StrIDICS).ToString), "1") = 0 Then
                    p_oHashMandatValue("STATUS") = "1"
                End If

                'Control import line before insert to database
                p_blnSuccess = m_CtrlSignMandat(p_oHashMandatValue, _
                                                p_hwdRptRejectFile, _
                                                p_intI, _
                                                p_oCmd, _
                                                p_iNbOfRej, _
                                                p_oHashOptImp)

                'If checking is true, The record is correct ->insert or update in database
                If p_blnSuccess Then
                    ' The database step runs only after m_CtrlSignMandat returns True. By then
                    ' that call has stored the database IDICS and IDMANDAT in the hashtable, and
                    ' the update needs both values.
                    p_blnSuccess = m_ImpSignMandatInDatabase(p_oHashMandatValue, _
                                                             p_hwdRptRejectFile, _
                                                             p_intI, _
                                                             p_oCmd, _
                                                             p_oHashMandatType, _
                                                             p_iNbOfMod, _
                                                             p_iNbOfRej)
                End If
            Else 'If signing mandate isn't authlorized in this ICS
                ' This reject uses m_MandatRptRej, not the m_SignMandatRptRej overloads that every
                ' other signing reject in this class goes through.
                m_MandatRptRej(p_oHashMandatValue, _
                               p_hwdRptRejectFile, _
                               p_intI, _
                               "IDS_MTECSIGN_ERR1", _
                               "", _
                               p_iNbOfRej)
            End If
        Catch ex As Exception
            ' WriteStackTrace is a shared flag that is set here and never cleared. Only the first
            ' failure after it is reset elsewhere carries the stack trace, wrapped in comment
            ' markers. Later failures send only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61040]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61040]" & ex.Message)
            End If
        Finally
            m_StrIDICS = Nothing
        End Try
    End Sub

    'Used to verify a record before record in the database
    Private Function m_CtrlSignMandat(ByRef p_oHashMandatValue As Hashtable, _
                                            ByRef p_hwdRptRejectFile As StreamWriter, _
                                            ByVal p_intI As Integer, _
                                            ByRef p_oCmd As Command, _
                                            ByRef p_iNbOfRej As Integer, _
                                            ByRef p_oHashOptImp As Hashtable) As Boolean

        ' One builder serves both lookups. It is emptied after each command text is taken, so the
        ' second query starts from an empty buffer.
        Dim m_strCase As New StringBuilder("", 256)
        Dim m_rsAccess As Recordset = Nothing
        Dim m_strValField As String

        ' The result starts as False, so every early Exit Function reports the record as rejected.
        ' It becomes True only at the end of the mandate checks.
        Dim m_blnReturn As Boolean = False

        Try

            'Verify the info of ics
            m_strCase.Append("SELECT IDICS FROM ICS WHERE ")
            ' Each value is placed inside an N'...' literal with its single quotes doubled. For
            ' example, O'Brien becomes O''Brien, so an embedded quote cannot end the literal.
            m_strCase.Append("CREAN = N'")
            m_strCase.Append(p_oHashMandatValue("KEY/CREAN").ToString.Replace("'", "''"))
            m_strCase.Append("' AND COUNTRY = N'")
            m_strCase.Append(p_oHashMandatValue("KEY/COUNTRY").ToString.Replace("'", "''"))
            m_strCase.Append("' AND KEYCTRL = N'")
            m_strCase.Append(p_oHashMandatValue("KEY/KEYCTRL").ToString.Replace("'", "''"))
            m_strCase.Append("' AND CODE = N'")
            ' Convert.ToString turns a Nothing KEY/CODE into an empty string. The other key parts
            ' use .ToString, which throws on a missing key, and that throw is caught by the outer
            ' handler.
            m_strCase.Append(Convert.ToString(p_oHashMandatValue("KEY/CODE")).Replace("'", "''"))
            m_strCase.Append("' AND IDCREAN = N'")
            m_strCase.Append(p_oHashMandatValue("KEY/IDCREAN").ToString.Replace("'", "''"))
            m_strCase.Append("' AND VPNAME = '")
            ' The ICS must also belong to the current entity, so an ICS that matches on every key
            ' part but sits under another VPNAME is not found.
            m_strCase.Append(Entity_Name)
            m_strCase.Append("'")

            Try
                'Execute request
                p_oCmd.CommandText = m_strCase.ToString
                ' The builder is cleared only after Execute succeeds. On failure the catch below
                ' exits at once, and the Finally block drops the builder anyway.
                m_rsAccess = p_oCmd.Execute
                m_strCase.Remove(0, m_strCase.Length)
            Catch ex As Exception

                'Request error !
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)

                ' Only the recordset holds anything here. The command and connection are passed as
                ' Nothing, so the caller's p_oCmd is not handed to FreeDbContext and stays
                ' available for later records.
                Dim trns As ADODB.Connection = Nothing
                Dim cmd As ADODB.Command = Nothing
                FreeDbContext(m_rsAccess, cmd, trns, 0)
                Exit Function
            End Try

            ' EOF means no ICS row matched all five key parts for this entity. The record is
            ' rejected with IDS_IMP_MDTE_ERR35.
            If m_rsAccess.EOF Then
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR35", "", p_iNbOfRej)
                m_rsAccess.Close()
                m_rsAccess = Nothing
                Exit Function
            Else
                ' The imported IDICS is overwritten with the database value. The mandate query
                ' appends this value without quotes.
                p_oHashMandatValue("IDICS") = m_rsAccess.Fields("IDICS").Value.ToString
            End If

            'End Verify the info of ics

            m_rsAccess.Close()
            m_rsAccess = Nothing

            'Verify the info of mandate 
            m_strValField = p_oHashMandatValue("KEY/REFERENCE").ToString
            ' KEY/REFERENCE must be non-empty and at most 35 characters. The length is measured
            ' before trimming, while the mandate query uses the trimmed value.
            If String.IsNullOrEmpty(m_strValField) Then
                'Reference is compulsory
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR9", "", p_iNbOfRej)
                Exit Function
            End If

            If m_strValField.Length > 35 Then
                'The length fied is greater than 35
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR8", "", p_iNbOfRej)
                Exit Function
            End If

            m_strValField = p_oHashMandatValue("DATE_SIGN").ToString
            If String.IsNullOrEmpty(m_strValField) Then
                'The Date Sign is compulsory
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR11", "", p_iNbOfRej)
                Exit Function
            End If
            ' DATE_SIGN must be exactly 10 characters and pass IsValidDate. For example,
            ' "12/25/2011" is accepted. The database step later splits this value on "/" and
            ' expects the year in the third part.
            If Not (m_strValField.Length = 10 AndAlso IsValidDate(m_strValField)) Then
                'The value is not a date or it overflows the dbtype !
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR10", "", p_iNbOfRej)
                Exit Function
            End If

            ' The signing place is required and limited to 35 characters, using the same rule as
            ' the reference.
            m_strValField = p_oHashMandatValue("DATE_SIGN_WHERE").ToString
            If String.IsNullOrEmpty(m_strValField) Then
                'The where sign is compulsory
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR2", "", p_iNbOfRej)
                Exit Function
            End If
            If m_strValField.Length > 35 Then
                'The length fied is greater than 35
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR18", "", p_iNbOfRej)
                Exit Function
            End If

            m_strCase.Append("Select MDTMASTER.IDMANDAT,MDTMASTER.STATUS from MDTMASTER ")
            m_strCase.Append(" where MDTMASTER.REFERENCE = N'")
            ' The reference was already checked to be non-empty, so the query normally carries the
            ' trimmed reference with its quotes doubled.
            m_strCase.Append(If(String.IsNullOrEmpty(p_oHashMandatValue("KEY/REFERENCE").ToString), "$$IT IS A NEW MANDATE$$", p_oHashMandatValue("KEY/REFERENCE").ToString.Replace("'", "''").Trim))
            m_strCase.Append("' and MDTMASTER.VPNAME = '")
            m_strCase.Append(Entity_Name)
            m_strCase.Append("' and MDTMASTER.IDICS = ")
            ' IDICS is appended without quotes because it was just read from the ICS table.
            m_strCase.Append(p_oHashMandatValue("IDICS"))

            Try
                'Execute request
                p_oCmd.CommandText = m_strCase.ToString
                ' CommandText has already copied the string, so emptying the builder before
                ' Execute does not change the query being run.
                m_strCase.Remove(0, m_strCase.Length)
                m_rsAccess = p_oCmd.Execute
            Catch ex As Exception

                'Request error !
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)

                Dim trns As ADODB.Connection = Nothing
                Dim cmd As ADODB.Command = Nothing
                FreeDbContext(m_rsAccess, cmd, trns, 0)
                Exit Function
            End Try

            ' No MDTMASTER row with this reference, entity and ICS means there is no mandate to
            ' sign. The record is rejected with IDS_MTECSIGN_ERR3.
            If m_rsAccess.EOF Then
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR3", "", p_iNbOfRej)
                m_rsAccess.Close()
                m_rsAccess = Nothing
                Exit Function
            Else
                ' IDMANDAT is stored before the status check. m_ImpSignMandatInDatabase uses it
                ' for the temp file name and for both WHERE clauses.
                p_oHashMandatValue("IDMANDAT") = m_rsAccess.Fields("IDMANDAT").Value.ToString
                ' CInt throws on a NULL STATUS. That throw is handled by the outer catch and
                ' raised as [61041], not written as a reject.
                If CInt(m_rsAccess.Fields("STATUS").Value) <> 7 Then 'Mandate is only possible to sign with status Ready to Signed by Debtor 
                    m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR4", "", p_iNbOfRej)
                    m_rsAccess.Close()
                    m_rsAccess = Nothing
                    Exit Function
                End If
            End If

            m_rsAccess.Close()
            m_rsAccess = Nothing

            'End Verify the info of mandate

            m_blnReturn = True

        Catch ex As Exception

            'Close connection and recordset
            Dim trns As ADODB.Connection = Nothing
            ' The outer handler releases any recordset still open from whichever lookup failed.
            Dim cmd As ADODB.Command = Nothing
            FreeDbContext(m_rsAccess, cmd, trns, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61041]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61041]" & ex.Message)
            End If

        Finally
            m_strCase = Nothing
            m_strValField = Nothing
        End Try

        ' True only when the ICS lookup, the field checks and the mandate lookup with status 7
        ' have all passed.
        Return m_blnReturn
    End Function

    'Used to customized the error message for xmlsign
    Private Sub m_SignMandatRptRej(ByRef p_oHashMandatValue As Hashtable, _
                            ByRef p_hwdRptRejectFile As StreamWriter, _
                            ByVal p_intI As Integer, _
                            ByVal p_strMotif As String, _
                            ByVal p_strErrDesc As String, _
                            ByRef p_iNbOfRej As Integer)

        Try
            ' Each reject becomes one <mandat><item> fragment. The message resource id goes in
            ' attribute m, the row number in r, and the error text in a CDATA block, empty when
            ' there is none.
            p_hwdRptRejectFile.WriteLine("<mandat><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)

            ' The class alternates by row number to stripe the report. For example, row 4 gets
            ' clsRqLstLight and row 5 gets clsRqLst.
            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' Each value is read with .ToString, so every key used here must be present in the
            ' hashtable. A missing key throws and is raised as [61042] instead of being written.
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_oHashMandatValue("KEY/REFERENCE").ToString)
            ' The four ICS parts are joined with no separator. For example, country "FR", key
            ' "12", code "ZZZ" and id "123456" give FR12ZZZ123456.
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", _
                p_oHashMandatValue("KEY/COUNTRY").ToString, _
                p_oHashMandatValue("KEY/KEYCTRL").ToString, _
                p_oHashMandatValue("KEY/CODE").ToString, _
                p_oHashMandatValue("KEY/IDCREAN").ToString)

            p_hwdRptRejectFile.WriteLine("<m_url><![CDATA[{0}]]></m_url>", p_oHashMandatValue("URLGEN").ToString)

            p_hwdRptRejectFile.WriteLine("</item></mandat>")

            ' The reject counter goes up only after the whole fragment has been written.
            p_iNbOfRej = p_iNbOfRej + 1

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61042]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61042]" & ex.Message)
            End If
        End Try
    End Sub

    'Used to insert or update a record in the database
    Private Function m_ImpSignMandatInDatabase(ByRef p_oHashMandatValue As Hashtable, _
                                                      ByRef p_hwdRptRejectFile As StreamWriter, _
                                                      ByVal p_intI As Integer, _
                                                      ByRef p_oCmd As Command, _
                                                      ByRef p_oHashMandatType As Hashtable, _
                                                      ByRef p_iNbOfMod As Integer, _
                                                      ByRef p_iNbOfRej As Integer) As Boolean

        Dim m_oWebClient As New WebClient
        Dim m_strCommandText As New StringBuilder("", 512)
        Dim m_oFileContent As BinaryReader = Nothing
        Dim m_iFileLength As Integer
        Dim m_strFileName As String = ""
        Dim m_blnReturn As Boolean = False
        Dim m_arrDateSigned() As String = Nothing
        Try

            ' The temp file name is built from the IDMANDAT set by m_CtrlSignMandat, so that
            ' method must have run first.
            m_strFileName = Get_TempFileName(Path.GetTempPath(), "mdte" & p_oHashMandatValue("IDMANDAT").ToString, "pdf")

            Try
                ' A URL that fails m_IsHttpUrl and a failed download both reject with
                ' IDS_MTECSIGN_ERR6. Only the download failure passes the exception text. Exit
                ' Function still runs the Finally block, which removes any temp file.
                If Not m_IsHttpUrl(p_oHashMandatValue("URLGEN").ToString) Then
                    m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR6", "", p_iNbOfRej)
                    Exit Function
                End If
                m_oWebClient.DownloadFile(p_oHashMandatValue("URLGEN").ToString, m_strFileName)
            Catch ex As Exception
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR6", ex.Message, p_iNbOfRej)
                Exit Function
            End Try

            ' The downloaded file is read back so its bytes can be bound as the PDF parameter. The
            ' reader stays open until the Finally block, which must close it before deleting the
            ' file.
            m_oFileContent = New System.IO.BinaryReader(System.IO.File.Open(m_strFileName, IO.FileMode.Open))
            m_iFileLength = m_oFileContent.BaseStream.Length
            ' An empty download is a reject (IDS_MTECSIGN_ERR5). Exit Try skips the counter and
            ' the True result, so the method returns False.
            If m_iFileLength > 0 Then
                'If the file is downloaded from UrlGen !
                'UPDATE the document as signed
                m_strCommandText.Append("UPDATE MDTMASTER SET ")
                ' The ? placeholder is filled by the binary parameter appended to p_oCmd further
                ' down.
                m_strCommandText.Append("PDF = ? , ")
                ' The mandate moves from status 7, checked in m_CtrlSignMandat, to status 8, with
                ' last action 10.
                m_strCommandText.Append("ID_LAST_ACTION = 10, STATUS = 8 ")
                'update Date_sign and where_sign
                m_strCommandText.Append(",DATE_SIGN={ts '")
                ' The date is split on "/" and rebuilt as an ODBC timestamp in the order
                ' third-first-second part. Single-digit parts are zero-padded, so "12/5/2011"
                ' becomes {ts '2011-12-05 00:00:00'}.
                m_arrDateSigned = p_oHashMandatValue("DATE_SIGN").ToString.Split("/"c)
                '{ts '2011-08-01 00:00:00'}
                m_strCommandText.Append(m_arrDateSigned(2))
                m_strCommandText.Append("-")
                If m_arrDateSigned(0).Length = 1 Then
                    m_strCommandText.Append("0")
                End If
                m_strCommandText.Append(m_arrDateSigned(0))
                m_strCommandText.Append("-")
                If m_arrDateSigned(1).Length = 1 Then
                    m_strCommandText.Append("0")
                End If
                m_strCommandText.Append(m_arrDateSigned(1))
                m_strCommandText.Append(" 00:00:00'}")
                m_strCommandText.Append(",DATE_SIGN_WHERE=N'")
                m_strCommandText.Append(p_oHashMandatValue("DATE_SIGN_WHERE").ToString.Replace("'", "''"))
                m_strCommandText.Append("'")

                ' MOTIF_LAST_MODIF is set to the marker $6$ for the signing update. The full user
                ' name has its quotes doubled before being embedded.
                m_strCommandText.Append(",MOTIF_LAST_MODIF = N'$6$', VUNAME_LAST_ACTION = '")
                m_strCommandText.Append(User_Name)
                m_strCommandText.Append("'")
                m_strCommandText.Append(", FULLVUNAME_LAST_ACTION = N'")
                m_strCommandText.Append(FullUser_Name.Replace("'", "''"))
                m_strCommandText.Append("'")
                m_strCommandText.Append(" WHERE IDMANDAT = ")
                m_strCommandText.Append(p_oHashMandatValue("IDMANDAT").ToString)

                p_oCmd.CommandText = m_strCommandText.ToString
                ' The parameter size is the file length, and ReadBytes reads the whole file, so
                ' the PDF column receives the complete downloaded document.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("PDF", _
                                                                DataTypeEnum.adBinary, _
                                                                ParameterDirectionEnum.adParamInput, _
                                                                m_iFileLength, _
                                                                m_oFileContent.ReadBytes(m_iFileLength)))
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                m_strCommandText.Remove(0, m_strCommandText.Length)
                ' p_oCmd is shared across records, so the PDF parameter is removed after the
                ' update. This keeps the next command from carrying a leftover parameter.
                p_oCmd.Parameters.Delete("PDF")

                ' This is the STATUS "1" set in m_RecordSignMandat when DBSIGNACT is "1". It runs
                ' as a separate UPDATE after the signing one, so the mandate passes through status
                ' 8 before reaching status 1 with action 4 and marker $7$.
                If String.Compare(p_oHashMandatValue("STATUS").ToString, "1") = 0 Then

                    m_strCommandText.Append("UPDATE MDTMASTER SET ")
                    m_strCommandText.Append("ID_LAST_ACTION = 4, STATUS = 1 ")

                    m_strCommandText.Append(",MOTIF_LAST_MODIF = N'$7$', VUNAME_LAST_ACTION = '")
                    m_strCommandText.Append(User_Name)
                    m_strCommandText.Append("'")
                    m_strCommandText.Append(", FULLVUNAME_LAST_ACTION = N'")
                    m_strCommandText.Append(FullUser_Name.Replace("'", "''"))
                    m_strCommandText.Append("'")
                    m_strCommandText.Append(" WHERE IDMANDAT = ")
                    m_strCommandText.Append(p_oHashMandatValue("IDMANDAT").ToString)

                    p_oCmd.CommandText = m_strCommandText.ToString

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    m_strCommandText.Remove(0, m_strCommandText.Length)
                End If

            Else
                m_SignMandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MTECSIGN_ERR5", "", p_iNbOfRej)
                Exit Try
            End If

            ' The modification counter and the True result are reached only after the signed
            ' update, and the optional status 1 update, have run.
            p_iNbOfMod = p_iNbOfMod + 1
            m_blnReturn = True

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61043]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61043]" & ex.Message)
            End If
        Finally

            ' The reader is closed first because the file it holds open must be released before
            ' File.Delete.
            If Not (m_oFileContent Is Nothing) Then
                m_oFileContent.Close()
                m_oFileContent = Nothing
            End If

            ' The existence check covers exits before any file was written, such as a rejected URL
            ' or a failed download.
            If System.IO.File.Exists(m_strFileName) Then
                System.IO.File.Delete(m_strFileName)
            End If

            m_strCommandText = Nothing
            m_strFileName = Nothing

            If m_arrDateSigned IsNot Nothing Then
                Array.Clear(m_arrDateSigned, 0, m_arrDateSigned.Length)
                m_arrDateSigned = Nothing
            End If

        End Try
        Return m_blnReturn
    End Function
#Region "method used to write error message to the rejected report file for signing mandate"
    'Used to customized the error message for xmlsign
    Private Sub m_SignMandatRptRej(ByRef p_objXPathNav As XPathNavigator, _
                                           ByRef p_hwdRptRejectFile As StreamWriter, _
                                           ByVal p_intI As Integer, _
                                           ByVal p_strMotif As String, _
                                           ByVal p_strErrDesc As String, _
                                           ByRef p_iNbOfRej As Integer)

        Try
            ' The fragment layout matches the hashtable overload, but the values are read through
            ' GetTagValue from the navigator. The paths map rum to the reference, the ics children
            ' to the joined ICS, and urlsignedpdf to the URL.
            p_hwdRptRejectFile.WriteLine("<mandat><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)

            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", GetTagValue("//signed_mandate_list/mandate/key/rum", p_objXPathNav, Nothing))
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", _
                 GetTagValue("//signed_mandate_list/mandate/key/ics/country", p_objXPathNav, Nothing), _
                 GetTagValue("//signed_mandate_list/mandate/key/ics/key", p_objXPathNav, Nothing), _
                GetTagValue("//signed_mandate_list/mandate/key/ics/business_code", p_objXPathNav, Nothing), _
                GetTagValue("//signed_mandate_list/mandate/key/ics/id_ics", p_objXPathNav, Nothing))
            p_hwdRptRejectFile.WriteLine("<m_url><![CDATA[{0}]]></m_url>", GetTagValue("//signed_mandate_list/mandate/data/urlsignedpdf", p_objXPathNav, Nothing))

            p_hwdRptRejectFile.WriteLine("</item></mandat>")

            ' As in the other overload, the counter rises only after every line is written.
            ' Failures are raised as [61044].
            p_iNbOfRej = p_iNbOfRej + 1
        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61044]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61044]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "método para generar el informe (funciona xml-sign mandate)"
    ''' <summary>
    ''' Writes a success entry with the same layout as a reject fragment, minus the m attribute and
    ''' the err element. It returns silently when no report writer is supplied.
    ''' </summary>
    Private Sub m_GenXmlRptSignMandatSuccess(ByRef p_hashMandatVal As Hashtable, _
                                                  ByRef p_hwdRptFile As StreamWriter, _
                                                  ByVal p_intI As Integer)
        Try
            If p_hwdRptFile Is Nothing Then Exit Sub
            p_hwdRptFile.WriteLine("<mandat><item r=""{0}"">", p_intI.ToString)
            If p_intI Mod 2 = 0 Then
                p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
            End If


            p_hwdRptFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_hashMandatVal("KEY/REFERENCE").ToString)
            p_hwdRptFile.WriteLine("<m_ics><![CDATA[{0}{1}{2}{3}]]></m_ics>", _
               p_hashMandatVal("KEY/COUNTRY").ToString,
               p_hashMandatVal("KEY/KEYCTRL").ToString,
               p_hashMandatVal("KEY/CODE").ToString,
               p_hashMandatVal("KEY/IDCREAN").ToString)

            p_hwdRptFile.WriteLine("<m_url><![CDATA[{0}]]></m_url>", p_hashMandatVal("URLGEN").ToString)

            p_hwdRptFile.WriteLine("</item></mandat>")
        Catch ex As System.Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61045]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61045]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Runs only when BENEF_NAME is blank. It reuses the name of a single existing beneficiary with
    ''' matching label, address, post code, town and country, or else builds a unique name. It then
    ''' copies the result to PAYEUR.
    ''' </summary>
    Private Sub m_CalculCodeDebtor(ByRef p_oCmd As Command, ByRef p_oHashMandatValue As Hashtable)
        Dim m_strCase As New StringBuilder("", 1024)
        Dim m_rsDebENTITY As Recordset = Nothing
        Dim m_oRd As New Random
        Dim m_strBenefName As String = ""
        Dim m_blnNameExists As Boolean = False

        Try
            If String.IsNullOrEmpty(p_oHashMandatValue("BENEF_NAME").ToString.Trim) Then
                ' Each address column matches the imported value or NULL, so stored rows with
                ' missing fields still count as candidates.
                m_strCase.Append("SELECT BENEF_NAME FROM BENEF WHERE ")
                m_strCase.Append("(BENEF_LABEL = N'")
                m_strCase.Append(p_oHashMandatValue("BENEF_LABEL").ToString.Replace("'", "''"))
                m_strCase.Append("' OR BENEF_LABEL IS NULL)")
                m_strCase.Append(" AND (BENEF_ADDRESS = N'")
                m_strCase.Append(p_oHashMandatValue("BENEF_ADDRESS").ToString.Replace("'", "''"))
                m_strCase.Append("' OR BENEF_ADDRESS IS NULL)")
                m_strCase.Append(" AND (BENEF_POST_CODE = N'")
                m_strCase.Append(p_oHashMandatValue("BENEF_POST_CODE").ToString.Replace("'", "''"))
                m_strCase.Append("' OR BENEF_POST_CODE IS NULL)")
                m_strCase.Append(" AND (BENEF_TOWN = N'")
                m_strCase.Append(p_oHashMandatValue("BENEF_TOWN").ToString.Replace("'", "''"))
                m_strCase.Append("' OR BENEF_TOWN IS NULL)")
                m_strCase.Append(" AND (BENEF_COUNTRY = N'")
                m_strCase.Append(p_oHashMandatValue("BENEF_COUNTRY").ToString.Replace("'", "''"))
                m_strCase.Append("' OR BENEF_COUNTRY IS NULL)")
                m_strCase.Append(" AND VPNAME = '")
                m_strCase.Append(Entity_Name)
                m_strCase.Append("'")


                p_oCmd.CommandText = m_strCase.ToString()
                m_strCase.Remove(0, m_strCase.Length)

                m_rsDebENTITY = p_oCmd.Execute
                ' Only exactly one match reuses an existing name. Zero or several matches fall
                ' through to building a new name.
                If Not m_rsDebENTITY.EOF AndAlso m_rsDebENTITY.RecordCount = 1 Then
                    p_oHashMandatValue("BENEF_NAME") = m_rsDebENTITY.Fields("BENEF_NAME").Value.ToString
                Else
                    ' The new name is taken from REFERENCE first, then BENEF_LABEL, then a random
                    ' number.
                    If String.IsNullOrEmpty(p_oHashMandatValue("REFERENCE").ToString) Then
                        If String.IsNullOrEmpty(p_oHashMandatValue("BENEF_LABEL").ToString) Then
                            ' The bound is the Random object's hash code with the sign bit
                            ' cleared. For example, a hash of 12345 yields a value from 0 to
                            ' 12344, and a hash of 0 yields 0.
                            p_oHashMandatValue("BENEF_NAME") = m_oRd.Next(m_oRd.GetHashCode And Integer.MaxValue).ToString
                        Else
                            p_oHashMandatValue("BENEF_NAME") = p_oHashMandatValue("BENEF_LABEL").ToString
                        End If
                    Else
                        p_oHashMandatValue("BENEF_NAME") = p_oHashMandatValue("REFERENCE").ToString
                    End If
                    ' An empty label takes the new name, so the beneficiary always ends up with a
                    ' label.
                    If String.IsNullOrEmpty(p_oHashMandatValue("BENEF_LABEL").ToString) Then
                        p_oHashMandatValue("BENEF_LABEL") = p_oHashMandatValue("BENEF_NAME")
                    End If

                    m_blnNameExists = True
                End If

                m_rsDebENTITY.Close()
                m_rsDebENTITY = Nothing

                If m_blnNameExists Then
                    ' In LIKE, "_" matches any single character, so the count covers every name
                    ' that is the base followed by at least one character. For example, base
                    ' DUPONT with DUPONT_1 and DUPONT_2 already stored gives CNT 3 and the name
                    ' DUPONT_3.
                    m_strCase.Append(" SELECT COUNT(*) + 1 AS CNT FROM BENEF WHERE BENEF_NAME LIKE N'")
                    m_strCase.Append(p_oHashMandatValue("BENEF_NAME").ToString.Replace("'", "''"))
                    m_strCase.Append("_%'")
                    m_strCase.Append(" AND VPNAME = '")
                    m_strCase.Append(Entity_Name)
                    m_strCase.Append("'")

                    p_oCmd.CommandText = m_strCase.ToString()
                    m_strCase.Remove(0, m_strCase.Length)

                    m_rsDebENTITY = p_oCmd.Execute
                    m_strBenefName = p_oHashMandatValue("BENEF_NAME").ToString & "_" & CType(m_rsDebENTITY.Fields("CNT").Value, Integer).ToString

                    ' The name is capped at 140 characters. The base is cut to 140 minus the
                    ' suffix length, so with CNT 12 the base keeps 137 characters and the result
                    ' is 137 + "_" + "12" = 140.
                    If m_strBenefName.Length > 140 Then
                        m_strBenefName = p_oHashMandatValue("BENEF_NAME").ToString.Substring(0, 140 - (CType(m_rsDebENTITY.Fields("CNT").Value, Integer).ToString.Length + 1))
                        p_oHashMandatValue("BENEF_NAME") = m_strBenefName & "_" & CType(m_rsDebENTITY.Fields("CNT").Value, Integer).ToString
                    Else
                        p_oHashMandatValue("BENEF_NAME") = m_strBenefName
                    End If

                    m_rsDebENTITY.Close()
                    m_rsDebENTITY = Nothing
                End If

                ' PAYEUR is set only in this blank-name branch. When BENEF_NAME arrived filled,
                ' PAYEUR is left as it was.
                p_oHashMandatValue("PAYEUR") = p_oHashMandatValue("BENEF_NAME")
            End If
        Catch ex As Exception
            ' Any open recordset is released before the error is raised as [61046].
            FreeDbContext(m_rsDebENTITY, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61046]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[61046]" & ex.Message)
            End If
        Finally
            m_strCase = Nothing
            m_oRd = Nothing
            m_strBenefName = Nothing
        End Try
    End Sub

End Class
