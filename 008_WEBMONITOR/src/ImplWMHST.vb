Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Public Class ImplWMHST
    Inherits BASE

    ''' <summary>
    ''' Win32 call that returns the locale identifier of the calling thread.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function GetThreadLocale() As Integer
    End Function

    ''' <summary>
    ''' Imported from licence.dll with the Cdecl calling convention. Its Boolean result is read
    ''' once, in the constructor, and cached in b1000Compatibility.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("licence.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=False, CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)> _
    Private Shared Function IsSbo1000() As Boolean
    End Function

    Private Const ERROR1 As String = "Day of week unknown."
    Private Const ERROR2 As String = "Period unknown."
    ''' <summary>
    ''' Set once per instance from IsSbo1000. m_AddCloison uses it to choose between the two shapes
    ''' of the rights subquery.
    ''' </summary>
    Private b1000Compatibility As Boolean

    Sub New()
        ' A failure to load or call licence.dll surfaces here, at construction, before any query
        ' method can run.
        b1000Compatibility = IsSbo1000()
    End Sub

    ''' <summary>
    ''' Appends a parenthesised subquery that yields WMREID values. Every caller first appends
    ''' "WMRIGHTENTITY.WMREID in ", so the text produced here must stay a complete, self-contained
    ''' subquery. Leading and trailing spaces keep it from merging with the tokens around it.
    ''' </summary>
    Private Sub m_AddCloison(ByRef p_strSQL As System.Text.StringBuilder)

        ' VB And is not short-circuit, so Entity_Type is read even when the flag is False. The
        ' wider branch applies only when the flag is set and Entity_Type equals 2; every other
        ' combination takes the plain per-user branch.
        If (b1000Compatibility And Entity_Type = 2) Then

            ' patch 2016032101
            p_strSQL.Append(" (SELECT DISTINCT WMRIGHTENTITY.WMREID FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMVPNAME IN (SELECT VPNAME FROM ENTITE WHERE VPNAME='")
            ' Doubling single quotes keeps the name inside the SQL literal. For example, O'Neil
            ' becomes O''Neil, which the database reads back as O'Neil. The same escaping is
            ' repeated for each user-supplied name below.
            p_strSQL.Append(Replace(Entity_Name, "'", "''"))
            ' Matches rights of the named entity itself and of any entity whose ATTACH_ENTITY
            ' points to it.
            p_strSQL.Append("' OR ATTACH_ENTITY='")
            p_strSQL.Append(Replace(Entity_Name, "'", "''"))
            p_strSQL.Append("')")
            p_strSQL.Append(" AND WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID")
            ' Matches every VUNAME in IUT that shares the ID_UTIL of User_Name, so rights given to
            ' any login of the same person are included.
            p_strSQL.Append(" AND VUNAME IN (SELECT VUNAME FROM IUT WHERE ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME='")
            p_strSQL.Append(Replace(User_Name, "'", "''"))
            p_strSQL.Append("'))")
            p_strSQL.Append(") ")
        Else

            ' patch 2016032101
            p_strSQL.Append(" (SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='")
            ' In this branch, only rights assigned directly to User_Name are returned.
            p_strSQL.Append(Replace(User_Name, "'", "''"))
            p_strSQL.Append("') ")
        End If

    End Sub

    'Method m_TestSecurity---------------------------------------------------------------
    'Description : check if the user has the right to access to the transaction purchased
    '              or signed
    'IN : p_oCmd                     command with the connection
    '     p_strHstPay                identifier of the transaction purchased
    '     p_strHstSign               identifier of the transaction signed
    'OUT :
    '------------------------------------------------------------------------------------
    Private Sub m_TestSecurity(ByRef p_oCmd As ADODB.Command, _
                               ByVal p_strHstPay As String, _
                               ByVal p_strHstSign As String, _
                               ByVal p_strHstCom As String)

        ' The builder is created with 1024 characters of initial capacity and grows automatically
        ' if the query is longer.
        Dim strSQL As New System.Text.StringBuilder("", 1024)
        Dim rs As ADODB.Recordset = Nothing

        Try
            'for compatibility
            If Entity_Name = "$AA$" Then

                ' A count of matching WMFILE rows decides access. Zero rows means refusal.
                strSQL.Append("SELECT count(*) AS CNT FROM WMFILE WHERE")

                ' Only one identifier is used, chosen in the order paid, signed, then common. A
                ' later non-empty argument is ignored when an earlier one is set.
                If Not String.IsNullOrEmpty(p_strHstPay) Then

                    ' The identifier is appended without quotes, so it is compared as a bare SQL
                    ' token against CORRID.
                    strSQL.Append(" WMFILE.CORRID = ")
                    strSQL.Append(p_strHstPay)
                ElseIf Not String.IsNullOrEmpty(p_strHstSign) Then

                    strSQL.Append(" WMFILE.REFTFI = ")
                    strSQL.Append(p_strHstSign)
                ElseIf Not String.IsNullOrEmpty(p_strHstCom) Then

                    strSQL.Append(" WMFILE.IDFIC = ")
                    strSQL.Append(p_strHstCom)
                End If

            Else

                ' Same identifier filter as above, plus a join to WMRIGHTENTITY so the count
                ' covers only files reachable through the caller's rights.
                strSQL.Append("SELECT count(*) AS CNT FROM WMFILE,WMRIGHTENTITY WHERE")

                If Not String.IsNullOrEmpty(p_strHstPay) Then

                    strSQL.Append(" WMFILE.CORRID = ")
                    strSQL.Append(p_strHstPay)
                ElseIf Not String.IsNullOrEmpty(p_strHstSign) Then

                    strSQL.Append(" WMFILE.REFTFI = ")
                    strSQL.Append(p_strHstSign)
                ElseIf Not String.IsNullOrEmpty(p_strHstCom) Then

                    strSQL.Append(" WMFILE.IDFIC = ")
                    strSQL.Append(p_strHstCom)
                End If
                ' A right entry covers a file only when partner, service, client, protocol and
                ' contract mode all match.
                strSQL.Append(" AND WMRIGHTENTITY.VPNAME = WMFILE.VPNAME ")
                strSQL.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
                ' NULL = NULL is not true in SQL, so both sides map NULL and the empty string to
                ' the same token '_TRUE_'. A right with no client name then matches a file with no
                ' client name, whether either side stores NULL or ''.
                strSQL.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN WMFILE.VCNAME IS NULL OR WMFILE.VCNAME = '' THEN '_TRUE_' ELSE WMFILE.VCNAME END ")
                strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
                strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
                ' The IN list is completed by the subquery that m_AddCloison appends next.
                strSQL.Append(" AND WMRIGHTENTITY.WMREID in ")

                m_AddCloison(strSQL)

            End If
            ' The builder is emptied right after its text is handed to the command, so it could be
            ' reused without carrying old SQL.
            p_oCmd.CommandText = strSQL.ToString
            strSQL.Remove(0, strSQL.Length)

            rs = p_oCmd.Execute()

            ' CNT is converted with CLng; a count of 0 means no file row is visible to this user
            ' for the given identifier.
            If CLng(rs.Fields("CNT").Value) = 0 Then

                Me.RaiseComException("YOU DO NOT HAVE ENOUGH RIGHT")

            End If

            rs.Close()
            rs = Nothing

        Catch ex As Exception

            ' Releases the recordset if it was opened. The command belongs to the caller and is
            ' passed as Nothing, so it is left alone.
            FreeDbContext(rs, Nothing, Nothing, 0)

            ' WriteStackTrace is shared state: only the first error reported while it is False
            ' carries the stack trace, wrapped in <!-- --> markers. Every later error gets just
            ' the code and message.
            If Not WriteStackTrace Then

                WriteStackTrace = True

                ' The [26005] prefix identifies errors coming from this method.
                Me.RaiseComException("[26005]" & ex.Message & "<!--" & ex.StackTrace & "-->")

            Else

                Me.RaiseComException("[26005]" & ex.Message)

            End If

        Finally

            ' Drops the builder reference on every exit path, normal or exceptional.
            strSQL = Nothing

        End Try

    End Sub

    'Method m_GetField-------------------------------------------------------------------
    'Description : INTERNAL METHOD - return the list of the fields to display
    'IN : p_strDataType        type of data
    '     p_strIdModel         identifier of the model
    '     p_objField           code of the field
    '     p_strXml             xml result
    '     p_strField           field return by the query
    '
    'OUT :
    '------------------------------------------------------------------------------------
    Private Sub m_GetField(ByRef p_objField As Hashtable, _
                            ByVal p_strDataType As String, _
                            ByVal p_strIdModel As String, _
                                ByRef p_strXml As System.Text.StringBuilder, _
                                ByRef p_strField As System.Text.StringBuilder, _
                                Optional ByRef p_oCmd As ADODB.Command = Nothing)

        ' String.Compare is case-sensitive here, so only the exact upper-case type names are
        ' recognised. Any other value appends nothing to the three outputs.
        If String.Compare(p_strDataType, "FILE") = 0 Then

            ' The built-in FILE layout is used when there is no model, when the model is "0", or
            ' when no command is available. FormatField needs a command to read the model
            ' definition.
            If p_strIdModel Is Nothing OrElse _
                    String.Compare(p_strIdModel, "0") = 0 OrElse _
                    p_oCmd Is Nothing Then

                ' The order of the item entries is the display order sent to the client. It
                ' differs on purpose from the column order in p_strField.
                p_strXml.Append("<item i=""2008""/>")
                p_strXml.Append("<item i=""2000""/>")
                p_strXml.Append("<item i=""2001""/>")
                p_strXml.Append("<item i=""2012""/>")
                p_strXml.Append("<item i=""2010""/>")
                p_strXml.Append("<item i=""2002""/>")
                p_strXml.Append("<item i=""2003""/>")
                p_strXml.Append("<item i=""2004""/>")
                p_strXml.Append("<item i=""2005""/>")
                p_strXml.Append("<item i=""2011""/>")
                p_strXml.Append("<item i=""2014""/>")
                p_strXml.Append("<item i=""2013""/>")
                p_strXml.Append("<item i=""2015""/>")

                ' p_objField maps a database column name to its display item id. Hashtable.Add
                ' throws on a duplicate key, so the table passed in must not already hold these
                ' column names.
                p_objField.Add("CORRID", "2008")
                p_objField.Add("REFTFI", "2000")
                p_objField.Add("IDFIC", "2001")
                p_objField.Add("STATUS_DATE", "2012")
                p_objField.Add("STATUS", "2010")
                p_objField.Add("VPNAME", "2002")
                p_objField.Add("TYPEPTC", "2003")
                p_objField.Add("VXNAME", "2004")
                p_objField.Add("VCNAME", "2005")
                p_objField.Add("REFEXT", "2011")
                p_objField.Add("AMOUNT", "2014")
                p_objField.Add("NBR_TRANS", "2013")

                ' This column list goes into the caller's SELECT. Its names must match the keys
                ' added above, so that each returned column can be looked up to its item id.
                p_strField.Append("WMFILE.CORRID,WMFILE.REFTFI,WMFILE.IDFIC,WMFILE.STATUS_DATE,WMFILE.STATUS,WMFILE.VPNAME,WMFILE.TYPEPTC,WMFILE.VXNAME,WMFILE.VCNAME,WMFILE.REFEXT,WMFILE.AMOUNT,WMFILE.NBR_TRANS")

            Else

                ' ---CUSTOMIZED FIELD, we load the definition in the table named 
                ' ---WMDISPMODEL and WMDISPFIELD 
                '
                MyBase.FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)

            End If

        ElseIf String.Compare(p_strDataType, "SESSION") = 0 Then

            ' Unlike FILE, only Nothing selects the default here. A model id, even "0", leaves all
            ' three outputs unchanged.
            If p_strIdModel Is Nothing Then

                p_strXml.Append("<item i=""3008""/>")
                p_strXml.Append("<item i=""3001""/>")
                p_strXml.Append("<item i=""3009""/>")
                p_strXml.Append("<item i=""3005""/>")
                p_strXml.Append("<item i=""3004""/>")
                p_strXml.Append("<item i=""3003""/>")
                p_strXml.Append("<item i=""3007""/>")
                p_strXml.Append("<item i=""3000""/>")
                p_strXml.Append("<item i=""3002""/>")
                p_strXml.Append("<item i=""3006""/>")

                p_objField.Add("HSTID", "3000")
                p_objField.Add("DATETIME", "3001")
                p_objField.Add("TYPE", "3002")
                p_objField.Add("TYPE_PTC", "3003")
                p_objField.Add("VCNAME", "3004")
                p_objField.Add("VFNAME", "3005")
                p_objField.Add("ASKDATE", "3006")
                p_objField.Add("NOMDOM", "3007")
                p_objField.Add("ERR", "3008")
                p_objField.Add("VPNAME", "3009")

                ' The {fn concat} ODBC escape joins the two error labels into ERR, with each NULL
                ' replaced by a space so the result is never NULL. COMRELANCE.ASKDATE is selected
                ' too, so the caller's FROM clause must include COMRELANCE.
                p_strField.Append(" {fn concat(CASE WHEN HST_TRF.PTCLIBRC IS NULL THEN ' ' ELSE HST_TRF.PTCLIBRC END,CASE WHEN HST_TRF.SECLIBRC IS NULL THEN ' ' ELSE HST_TRF.SECLIBRC END)} AS ERR, HST_TRF.DATETIME, HST_TRF.VPNAME, HST_TRF.VFNAME, HST_TRF.VCNAME, HST_TRF.TYPE_PTC, HST_TRF.NOMDOM,HST_TRF.HSTID, HST_TRF.TYPE, COMRELANCE.ASKDATE")

            End If

        ElseIf String.Compare(p_strDataType, "HSTTRANSFERT") = 0 Then

            ' For HSTTRANSFERT, only the display items and the column map are filled. Nothing is
            ' appended to p_strField.
            If p_strIdModel Is Nothing Then

                p_strXml.Append("<item i=""4000""/>")
                p_strXml.Append("<item i=""4001""/>")
                p_strXml.Append("<item i=""4008""/>")
                p_strXml.Append("<item i=""4002""/>")
                p_strXml.Append("<item i=""4003""/>")
                p_strXml.Append("<item i=""4004""/>")
                p_strXml.Append("<item i=""4005""/>")
                p_strXml.Append("<item i=""4006""/>")
                p_strXml.Append("<item i=""4007""/>")

                p_objField.Add("TYPE", "4000")
                p_objField.Add("DATETIME", "4001")
                p_objField.Add("NOMFICTRACE", "4008")
                p_objField.Add("VPNAME", "4002")
                p_objField.Add("TYPE_PTC", "4003")
                p_objField.Add("VFNAME", "4004")
                p_objField.Add("VCNAME", "4005")
                p_objField.Add("ACCES", "4006")
                p_objField.Add("NUMREQEX", "4007")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns 0 after processing, or 1 when the reference string is empty or holds no µ separator.
    ''' Errors are reported through RaiseComException rather than through the return value.
    ''' </summary>
    Public Function ImplRetryRecv(ByVal p_strNbRef As String) As Integer

        Dim strSQL As New System.Text.StringBuilder("", 512)
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim arrNb() As String
        Dim lngIndex As Integer
        Dim strHstId As String
        Dim cfile As New SERVERCOMLib.File

        ImplRetryRecv = 0

        Try

            ' Only callers with the administrating privilege can trigger a receive retry. Anyone
            ' else gets an exception.
            If Administrating_Privilege Then

                If String.IsNullOrEmpty(p_strNbRef) OrElse Not p_strNbRef.Contains("µ") Then

                    Return 1

                End If

                ' Both the command and the connection are prepared before the command is bound to
                ' the connection, which is opened with the Dsn_Fi connection string.
                InitCommand(cmd, True)

                ' A client-side cursor is set before opening, because CursorLocation must be fixed
                ' before the connection opens to take effect on it.
                cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                cn.Open(Dsn_Fi)

                InitConnection(cn)

                cmd.ActiveConnection = cn

                'split to get identifier
                arrNb = p_strNbRef.Split("µ"c)

                For lngIndex = 1 To arrNb.Length - 1

                    ' Takes everything after the first '='. If a segment has no '=', IndexOf
                    ' returns -1, so the start is 0 and the whole segment is kept.
                    strHstId = arrNb(lngIndex).Substring(arrNb(lngIndex).IndexOf("=") + 1, arrNb(lngIndex).Length - arrNb(lngIndex).IndexOf("=") - 1)

                    ' Only all-digit ids are used, which keeps the value safe to append bare into
                    ' the SQL below. Other segments are skipped without any error.
                    If System.Text.RegularExpressions.Regex.IsMatch(strHstId, "^[0-9]+$") Then

                        If Entity_Name = "$AA$" Then

                            ' Only history rows with MODETRF=0 and ACCES=1 are eligible for a
                            ' receive retry.
                            strSQL.Append("SELECT NOMDOM,VPNAME,VFNAME,TYPE_PTC,VCNAME,NUMREQEX FROM HST_TRF WHERE MODETRF=0 AND ACCES=1 AND HSTID=")
                            strSQL.Append(strHstId)

                        Else

                            strSQL.Append("SELECT HST_TRF.NOMDOM,HST_TRF.VPNAME,HST_TRF.VFNAME,HST_TRF.TYPE_PTC,HST_TRF.VCNAME,HST_TRF.NUMREQEX FROM HST_TRF,WMRIGHTENTITY WHERE ")
                            ' The history columns are cast to CHAR(8) so they compare with the
                            ' right-entity columns at the same fixed width.
                            strSQL.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.VCNAME = CAST(HST_TRF.VCNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
                            strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
                            strSQL.Append(" AND WMRIGHTENTITY.WMREID in ")
                            m_AddCloison(strSQL)
                            strSQL.Append(" AND HST_TRF.MODETRF=0 And HST_TRF.ACCES=1 And HST_TRF.HSTID=")
                            strSQL.Append(strHstId)
                        End If

                        cmd.CommandText = strSQL.ToString
                        strSQL.Remove(0, strSQL.Length)

                        rs = cmd.Execute()

                        ' An empty result, from an unknown id, a wrong mode or access, or no
                        ' matching right, skips this id silently.
                        If Not rs.EOF Then

                            ' Every NULL column becomes an empty string (or 0 for the protocol),
                            ' so the transfer object never receives DBNull.
                            If rs.Fields("NOMDOM").Value Is DBNull.Value Then
                                cfile.ComputerName = ""
                            Else
                                cfile.ComputerName = CStr(rs.Fields("NOMDOM").Value)
                            End If
                            ' The server name comes from Duplicata_Name and not from the history
                            ' row.
                            cfile.ServerName = Duplicata_Name

                            If rs.Fields("VPNAME").Value Is DBNull.Value Then
                                cfile.EntityName = ""
                            Else
                                cfile.EntityName = CStr(rs.Fields("VPNAME").Value)
                            End If

                            If rs.Fields("VFNAME").Value Is DBNull.Value Then
                                cfile.ServiceName = ""
                            Else
                                cfile.ServiceName = CStr(rs.Fields("VFNAME").Value)
                            End If

                            If rs.Fields("TYPE_PTC").Value Is DBNull.Value Then
                                cfile.Protocol = 0
                            Else
                                cfile.Protocol = CInt(rs.Fields("TYPE_PTC").Value)
                            End If

                            If rs.Fields("VCNAME").Value Is DBNull.Value Then
                                cfile.ClientName = ""
                            Else
                                cfile.ClientName = CStr(rs.Fields("VCNAME").Value)
                            End If

                            If rs.Fields("NUMREQEX").Value IsNot DBNull.Value Then
                                cfile.Reference = CStr(rs.Fields("NUMREQEX").Value)
                            Else
                                cfile.Reference = ""
                            End If

                            ' The COM result is converted with CBool. Only a successful receive is
                            ' logged in COMRELANCE, with the history id, the current time via {fn
                            ' now()}, and the new request id quoted as text.
                            If CBool(cfile.Recv()) Then

                                strSQL.Append("INSERT INTO COMRELANCE (HSTID,ASKDATE,CHILDNUMREQINT) VALUES (")
                                strSQL.Append(strHstId)
                                strSQL.Append(",{fn now()},'")
                                strSQL.Append(cfile.RequestID)
                                strSQL.Append("')")
                                cmd.CommandText = strSQL.ToString
                                strSQL.Remove(0, strSQL.Length)
                                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            End If

                        End If
                        ' The recordset is closed on every iteration, whether or not a row was
                        ' found, before rs is reassigned for the next id.
                        rs.Close()
                        rs = Nothing

                    End If

                Next

                ' The connection is closed only on the normal path. After an error, FreeDbContext
                ' releases the recordset, command and connection instead.
                cmd = Nothing
                cn.Close()
                cn = Nothing
            Else

                Me.RaiseComException("YOU DO NOT HAVE ENOUGH PRIVILEGES.")

            End If

        Catch ex As Exception

            FreeDbContext(rs, cmd, cn, 0)

            If Not WriteStackTrace Then

                WriteStackTrace = True

                ' The [26001] prefix identifies receive-retry errors.
                Me.RaiseComException("[26001]" & ex.Message & "<!--" & ex.StackTrace & "-->")

            Else

                Me.RaiseComException("[26001]" & ex.Message)

            End If

        Finally

            strHstId = Nothing
            ' One transfer object is reused for every id in the loop and released only here.
            cfile = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Mirrors ImplRetryRecv for outgoing transfers. It uses the same reference format, the same
    ''' return values and the same rights filter.
    ''' </summary>
    Public Function ImplRetrySend(ByVal p_strNbRef As String) As Integer

        Dim strSQL As New System.Text.StringBuilder("", 512)
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim arrNb() As String
        Dim lngIndex As Integer
        Dim strHstId As String
        Dim cfile As New SERVERCOMLib.File

        ImplRetrySend = 0

        Try

            If Administrating_Privilege Then

                If String.IsNullOrEmpty(p_strNbRef) OrElse Not p_strNbRef.Contains("µ") Then

                    Return 1

                End If

                InitCommand(cmd, True)

                cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                cn.Open(Dsn_Fi)

                InitConnection(cn)

                cmd.ActiveConnection = cn

                'split to get identifier
                arrNb = p_strNbRef.Split("µ"c)

                For lngIndex = 1 To arrNb.Length - 1

                    strHstId = arrNb(lngIndex).Substring(arrNb(lngIndex).IndexOf("=") + 1, arrNb(lngIndex).Length - arrNb(lngIndex).IndexOf("=") - 1)

                    If System.Text.RegularExpressions.Regex.IsMatch(strHstId, "^[0-9]+$") Then

                        If Entity_Name = "$AA$" Then

                            ' A send retry selects rows with ACCES=0 instead of 1 and also reads
                            ' IDFICVFS, the stored file id needed to resend.
                            strSQL.Append("SELECT NOMDOM,VPNAME,VFNAME,TYPE_PTC,VCNAME,NUMREQEX,IDFICVFS FROM HST_TRF WHERE MODETRF=0 AND ACCES=0 AND HSTID=")
                            strSQL.Append(strHstId)

                        Else

                            strSQL.Append("SELECT HST_TRF.NOMDOM,HST_TRF.VPNAME,HST_TRF.VFNAME,HST_TRF.TYPE_PTC,HST_TRF.VCNAME,HST_TRF.NUMREQEX,HST_TRF.IDFICVFS FROM HST_TRF,WMRIGHTENTITY WHERE ")
                            strSQL.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.VCNAME = CAST(HST_TRF.VCNAME AS CHAR(8))")
                            strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
                            strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
                            strSQL.Append(" AND WMRIGHTENTITY.WMREID in ")
                            m_AddCloison(strSQL)
                            ' This filter must stay in step with the $AA$ branch above, so that
                            ' both paths pick the same kind of history row.
                            strSQL.Append(" AND HST_TRF.MODETRF=0 And HST_TRF.ACCES=0 And HST_TRF.HSTID=")
                            strSQL.Append(strHstId)
                        End If

                        cmd.CommandText = strSQL.ToString
                        strSQL.Remove(0, strSQL.Length)

                        rs = cmd.Execute()

                        If Not rs.EOF Then

                            If rs.Fields("NOMDOM").Value Is DBNull.Value Then
                                cfile.ComputerName = ""
                            Else
                                cfile.ComputerName = CStr(rs.Fields("NOMDOM").Value)
                            End If
                            cfile.ServerName = Duplicata_Name

                            If rs.Fields("VPNAME").Value Is DBNull.Value Then
                                cfile.EntityName = ""
                            Else
                                cfile.EntityName = CStr(rs.Fields("VPNAME").Value)
                            End If

                            If rs.Fields("VFNAME").Value Is DBNull.Value Then
                                cfile.ServiceName = ""
                            Else
                                cfile.ServiceName = CStr(rs.Fields("VFNAME").Value)
                            End If

                            If rs.Fields("TYPE_PTC").Value Is DBNull.Value Then
                                cfile.Protocol = 0
                            Else
                                cfile.Protocol = CInt(rs.Fields("TYPE_PTC").Value)
                            End If

                            If rs.Fields("VCNAME").Value Is DBNull.Value Then
                                cfile.ClientName = ""
                            Else
                                cfile.ClientName = CStr(rs.Fields("VCNAME").Value)
                            End If

                            ' When NUMREQEX is NULL, Reference is not assigned, so the reused
                            ' cfile keeps the value set for an earlier id in the loop.
                            If rs.Fields("NUMREQEX").Value IsNot DBNull.Value Then
                                cfile.Reference = CStr(rs.Fields("NUMREQEX").Value)
                            End If

                            If rs.Fields("IDFICVFS").Value Is DBNull.Value Then
                                ' A NULL IDFICVFS is passed to the transfer object as FileID 0.
                                cfile.FileID = 0
                            Else
                                cfile.FileID = CInt(rs.Fields("IDFICVFS").Value)
                            End If

                            ' The resend result is logged exactly as a receive retry is, so
                            ' COMRELANCE holds retries of both directions.
                            If CBool(cfile.ReSend()) Then

                                strSQL.Append("INSERT INTO COMRELANCE (HSTID,ASKDATE,CHILDNUMREQINT) VALUES (")
                                strSQL.Append(strHstId)
                                strSQL.Append(",{fn now()},'")
                                strSQL.Append(cfile.RequestID)
                                strSQL.Append("')")
                                cmd.CommandText = strSQL.ToString
                                strSQL.Remove(0, strSQL.Length)
                                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            End If

                        End If
                        rs.Close()
                        rs = Nothing

                    End If

                Next

                cmd = Nothing
                cn.Close()
                cn = Nothing

            Else

                Me.RaiseComException("YOU DO NOT HAVE ENOUGH PRIVILEGES.")

            End If

        Catch ex As Exception

            FreeDbContext(rs, cmd, cn, 0)

            If Not WriteStackTrace Then

                WriteStackTrace = True

                ' The [26021] prefix identifies send-retry errors.
                Me.RaiseComException("[26021]" & ex.Message & "<!--" & ex.StackTrace & "-->")

            Else

                Me.RaiseComException("[26021]" & ex.Message)

            End If

        Finally

            strHstId = Nothing
            cfile = Nothing

        End Try

    End Function

End Class
