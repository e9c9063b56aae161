' BENEF is the COM-visible entry point. Its write-only properties forward settings to BASE, and
' its two methods cast the COM argument to REQUESTDATA and delegate to ImplBENEF. ImplBENEF reads
' and writes each user's CREA and MOD flags in MDTEMODCREABENEF. The users covered belong to the
' current entity, plus its attached entities when Entity_Type is 2. Request keys have the form
' prefix_VPNAME_VUNAME: the listing shows one page of users as XML and echoes pending request
' values, while the update applies every key inside one transaction. Both methods first check
' IsMdtAccess against "MASTERMDTE", open Dsn_Fi and apply the session instructions.
Imports Sage.Eb.Event.Outils
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed class id and ProgId let COM clients create the class. ClassInterfaceType.None exposes
''' only the members of _BENEF.
''' </summary>
<GuidAttribute("C125A1FC-D4FC-43ff-9CC5-501AB5FEBA3C"), ClassInterfaceAttribute(ClassInterfaceType.None), ProgIdAttribute("MANDATE.BENEFICIARY")> _
Public Class BENEF
    Inherits ImplBENEF
    Implements _BENEF

    Public Sub SetUsrCreaModBenef(ByRef p_oValues As Object) Implements _BENEF.SetUsrCreaModBenef
        ' The argument must really be a REQUESTDATA, otherwise the cast throws before any database
        ' work starts.
        ImplSetUsrCreaModBenef(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function LstUsrCreaModBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByRef p_oValues As Object) As String Implements _BENEF.LstUsrCreaModBenef
        Return ImplLstUsrCreaModBenef(p_strCurrentPage, p_strPageSize, CType(p_oValues, REQUESTDATA))
    End Function

    Public WriteOnly Property EntityName() As String Implements _BENEF.EntityName
        Set(ByVal Value As String)
            ' These setters must all run before either method is called. Dsn_Fi is the connection
            ' string passed to Open.
            Entity_Name = Value
        End Set
    End Property
    Public WriteOnly Property DsnFi() As String Implements _BENEF.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String Implements _BENEF.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public WriteOnly Property DbTO() As Integer Implements _BENEF.DbTO
        Set(ByVal Value As Integer)
            ' Goes through Db_To, so TIMEOUT is updated as well as the command timeout.
            Db_To = Value
        End Set
    End Property
    WriteOnly Property DbSessionInstructions() As String Implements _BENEF.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property
    WriteOnly Property EntityType() As Short Implements _BENEF.EntityType
        Set(ByVal Value As Short)
            Entity_Type = Value
        End Set
    End Property
End Class


Public Class ImplBENEF
    Inherits BASE

    Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Integer

    Private Shared Function m_SqlQuote(ByVal p_strValue As String) As String
        ' Doubles every single quote so the value can sit inside a quoted SQL literal: O'Neil
        ' becomes O''Neil. Nothing stays Nothing.
        If p_strValue Is Nothing Then Return Nothing
        Return p_strValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the VUNAME part of a key made of a prefix of p_iPrefixLen characters, a VPNAME,
    ''' an underscore and the VUNAME. The longest known VPNAME followed by an underscore is
    ''' skipped; otherwise the first underscore after the prefix separates the two parts.
    ''' </summary>
    Private Shared Function m_GetVuName(ByVal p_strKey As String, ByVal p_iPrefixLen As Integer, ByVal p_lstVpNames As System.Collections.Generic.List(Of String)) As String
        ' Example: with prefix length 5 and entity names VP and VP_A, the key CREA_VP_A_USER
        ' leaves VP_A_USER. Both VP_ and VP_A_ match, the longer one (length 4) wins, and the
        ' result is USER.
        Dim l_strRest As String = p_strKey.Substring(p_iPrefixLen)
        Dim l_iVpLen As Integer = -1
        For Each l_strVp As String In p_lstVpNames
            ' Uses an ordinal, case-sensitive comparison, so the entity name must match the key
            ' exactly after its trim.
            If l_strVp.Length > l_iVpLen AndAlso l_strRest.StartsWith(l_strVp & "_", StringComparison.Ordinal) Then l_iVpLen = l_strVp.Length
        Next
        If l_iVpLen >= 0 Then Return l_strRest.Substring(l_iVpLen + 1)
        ' Fallback when no known entity name matches. For MOD_X_U with an empty list, the search
        ' starts at index 5, finds the underscore at 5 and returns U. If there is no underscore,
        ' IndexOf gives -1 and the whole key is returned.
        Return p_strKey.Substring(p_strKey.IndexOf("_"c, p_iPrefixLen + 1) + 1)
    End Function

    Public Sub ImplSetUsrCreaModBenef(ByRef p_oValues As REQUESTDATA)
        Dim l_oConn As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_sbQuery As New StringBuilder("", 512)
        Dim l_enuValues As IEnumerator
        Dim l_iTransLevel As Integer = 0
        Dim l_strVuName As String = Nothing
        Dim l_strKey As String = Nothing
        Dim l_lstVpNames As New System.Collections.Generic.List(Of String)
        Try
            ' The timeout is set before the connection opens. The same command object is reused
            ' for every query below, so they all share the connection and its transaction.
            Call InitCommand(l_oCmd)
            l_oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            Call InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn
            ' BeginTrans returns the nesting level (1 at the top level). The catch block passes it
            ' to FreeDbContext so that a failure rolls back every write made so far.
            l_iTransLevel = l_oConn.BeginTrans()

            ' Runs before any write. A refusal jumps to the catch block, which rolls back and
            ' wraps the message as 62001.
            If Not IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' The current entity is always a candidate name for splitting keys. Entity type 2 adds
            ' every entity whose ATTACH_ENTITY is the current one.
            If Entity_Name IsNot Nothing Then l_lstVpNames.Add(Entity_Name.Trim)
            If Entity_Type = 2 Then
                l_oCmd.CommandText = "SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = ?"
                ' Entity_Name is bound as a 30-character varchar parameter. It is deleted right
                ' after the query runs so the later text queries on this command run without a
                ' stray parameter.
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 30, Entity_Name))
                Dim l_oRsVp As ADODB.Recordset = l_oCmd.Execute
                l_oCmd.Parameters.Delete(0)
                While Not l_oRsVp.EOF
                    l_lstVpNames.Add(l_oRsVp.Fields("VPNAME").Value.ToString.Trim)
                    l_oRsVp.MoveNext()
                End While
                l_oRsVp.Close()
                l_oRsVp = Nothing
            End If

            l_enuValues = p_oValues.Keys.GetEnumerator

            While l_enuValues.MoveNext
                l_strKey = l_enuValues.Current.ToString
                ' Keys must be longer than 6 characters so the Substring(0, 6) test below cannot
                ' overflow. Keys whose value is Nothing are skipped, but any other value, even
                ' "0", triggers its action.
                If l_strKey.Length > 6 Then
                    If p_oValues.Item(l_enuValues.Current.ToString) IsNot Nothing Then

                        ' Keys have the form CREA_<VPNAME>_<VUNAME>. The known VPNAME after the
                        ' prefix is skipped. For example, "CREA_VP1_USER" yields "USER".
                        If String.Compare(l_strKey.Substring(0, 5), "CREA_") = 0 Then
                            'Récup du VuName à la fin de la clé CREA
                            l_strVuName = m_GetVuName(l_strKey, 5, l_lstVpNames)
                            ' CREA_ sets CREA to 1 and UCREA_ sets it to 0. MOD_ and UMOD_ do the
                            ' same for MOD. The four prefixes are distinct, so each key triggers
                            ' at most one write.
                            Call m_SetUsrCreaBenef(l_strVuName, l_oCmd, "1")
                        End If

                        ' MOD_ is four characters. For example, "MOD_VP1_USER" yields "USER".
                        If String.Compare(l_enuValues.Current.ToString.Substring(0, 4), "MOD_") = 0 Then
                            l_strVuName = m_GetVuName(l_strKey, 4, l_lstVpNames)
                            ' If a user receives both CREA_ and MOD_ keys, the first write inserts
                            ' the row and the second one finds it in the same transaction and
                            ' updates it.
                            Call m_SetUsrModBenef(l_strVuName, l_oCmd, "1")
                        End If

                        If String.Compare(l_strKey.Substring(0, 6), "UCREA_") = 0 Then
                            l_strVuName = m_GetVuName(l_strKey, 6, l_lstVpNames)
                            Call m_SetUsrCreaBenef(l_strVuName, l_oCmd, "0")
                        End If

                        If String.Compare(l_strKey.Substring(0, 5), "UMOD_") = 0 Then
                            l_strVuName = m_GetVuName(l_strKey, 5, l_lstVpNames)
                            Call m_SetUsrModBenef(l_strVuName, l_oCmd, "0")
                        End If
                    End If
                End If
            End While
            ' Commits only after every key has been applied, so a failure on any key undoes them
            ' all.
            l_oConn.CommitTrans()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

        Catch ex As Exception
            ' An empty recordset variable fills the first optional argument. l_iTransLevel is
            ' non-zero once BeginTrans has run, which triggers the rollback.
            Dim l_oRs As ADODB.Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_iTransLevel)
            ' The stack trace is appended, inside an HTML comment, only while WriteStackTrace is
            ' still false, and the flag is then set. For example, a failure in m_SetUsrCreaBenef
            ' yields "[62003]msg<!--trace-->", and this catch turns it into
            ' "[62001][62003]msg<!--trace-->". The flag stays true for later calls on the same
            ' instance.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[62001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[62001]" & ex.Message)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns the pagination fragment from GetPagination, a &lt;usr&gt; list for the requested
    ''' page, and an &lt;input&gt; list of request keys that still carry values. p_strCurrentPage is
    ''' 1-based, and p_strPageSize must convert to an integer.
    ''' </summary>
    Public Function ImplLstUsrCreaModBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByRef p_objValues As REQUESTDATA) As String
        Dim l_sbResult As StringBuilder = New StringBuilder("", 1024)
        Dim l_sbWhere As StringBuilder = New StringBuilder("", 256)
        Dim l_sbQuery As StringBuilder = New StringBuilder("", 256)
        Dim l_oConn As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_Data As Array
        Dim i As Integer
        Dim l_sbWhereVp As StringBuilder = New StringBuilder("", 256)
        Dim l_enuValues As IEnumerator
        Dim l_strKey As String = Nothing

        ImplLstUsrCreaModBenef = ""
        Try
            Call InitCommand(l_oCmd)
            l_oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            Call InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            If Not IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") Then
                Call RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' This WHERE fragment is shared by the count query and the data query, so the entity
            ' name is embedded as a quoted literal rather than bound as a parameter.
            If Entity_Type = 2 Then
                l_sbWhereVp.Append(" ( UTILS.VPNAME = '")
                l_sbWhereVp.Append(m_SqlQuote(Entity_Name))
                l_sbWhereVp.Append("' OR UTILS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                l_sbWhereVp.Append(m_SqlQuote(Entity_Name))
                l_sbWhereVp.Append("')) ")
            Else
                l_sbWhereVp.Append(" UTILS.VPNAME = '")
                l_sbWhereVp.Append(m_SqlQuote(Entity_Name))
                l_sbWhereVp.Append("' ")
            End If

            'Find record set
            l_sbWhere.Append(" select COUNT(*) AS NUMELMNT from UTILS ")
            ' GetPagination receives this count query over the same filter to work out the page
            ' figures.
            l_sbWhere.Append(" WHERE ")
            l_sbWhere.Append(l_sbWhereVp.ToString)

            ' Column positions used by GetRows below: 0 VUNAME, 1 NOM_UTIL, 2 PRENOM_UTIL, 3 CREA,
            ' 4 MOD, 5 VPNAME, 6 ENTITE.NOM. Because of the left joins, users with no
            ' MDTEMODCREABENEF row come back with empty CREA and MOD.
            l_sbQuery.Append(" select UTILS.VUNAME,UTILS.NOM_UTIL,UTILS.PRENOM_UTIL,MDTEMODCREABENEF.CREA,MDTEMODCREABENEF.MOD,UTILS.VPNAME,ENTITE.NOM from UTILS")
            l_sbQuery.Append(" LEFT OUTER JOIN MDTEMODCREABENEF ON MDTEMODCREABENEF.VUNAME = UTILS.VUNAME")
            l_sbQuery.Append(" LEFT OUTER JOIN ENTITE ON UTILS.VPNAME = ENTITE.VPNAME")
            l_sbQuery.Append(" WHERE ")
            l_sbQuery.Append(l_sbWhereVp.ToString)
            ' The fixed ordering makes the Move offset below land on the same rows for a given
            ' page number on each call.
            l_sbQuery.Append(" ORDER BY UTILS.VPNAME ASC, UTILS.VUNAME ASC")

            'Construction de la pagination et écriture de la première partie du XML
            l_sbResult.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_sbWhere.ToString, l_oCmd, ""))

            l_oCmd.CommandText = l_sbQuery.ToString
            l_sbQuery.Remove(0, l_sbQuery.Length)

            l_oRs = l_oCmd.Execute
            With l_oRs
                If Not .EOF Then
                    ' déplacement sur le postion de la page demandée
                    If p_strCurrentPage.Length > 0 AndAlso IsNumeric(p_strCurrentPage) AndAlso CInt(p_strCurrentPage) > 1 Then
                        ' Skips the rows of earlier pages. For page 3 with a size of 20, Move(40)
                        ' skips 40 rows and GetRows returns rows 41 to 60, or fewer on the last
                        ' page.
                        .Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                        l_Data = .GetRows(CInt(p_strPageSize))

                    Else
                        l_Data = .GetRows(CInt(p_strPageSize))
                    End If

                    .Close()
                    l_oRs = Nothing

                    'Constitution du XML
                    l_sbResult.Append("<usr>")
                    ' GetRows returns an array indexed by [column, row], so dimension 1 is the
                    ' number of rows read.
                    For i = 0 To l_Data.GetLength(1) - 1
                        l_sbResult.Append("<row i=""")
                        ' The row attribute holds the trimmed VPNAME, which is the entity part of
                        ' the request keys.
                        l_sbResult.Append(l_Data.GetValue(5, i).ToString.Trim)
                        l_sbResult.Append(""">")

                        'Id
                        l_sbResult.Append("<id>")
                        l_sbResult.Append(l_Data.GetValue(0, i).ToString.Trim)
                        l_sbResult.Append("</id>")

                        'Lib
                        l_sbResult.Append("<desc><![CDATA[")

                        ' The description reads VUNAME - NOM PRENOM inside CDATA, using the
                        ' untrimmed values.
                        l_sbResult.Append(l_Data.GetValue(0, i))
                        l_sbResult.Append(" - ")
                        l_sbResult.Append(l_Data.GetValue(1, i))
                        l_sbResult.Append(" ")
                        l_sbResult.Append(l_Data.GetValue(2, i))
                        l_sbResult.Append("]]></desc>")

                        'Libetabl
                        l_sbResult.Append("<vp><![CDATA[")
                        l_sbResult.Append(l_Data.GetValue(6, i))
                        l_sbResult.Append("]]></vp>")

                        'Crea
                        l_strKey = "CREA_" & l_Data.GetValue(5, i).ToString.Trim & "_" & l_Data.GetValue(0, i).ToString.Trim
                        If p_objValues.ContainsKey(l_strKey) Then
                            l_sbResult.Append("<crea>")
                            l_sbResult.Append(p_objValues.Item(l_strKey))
                            l_sbResult.Append("</crea>")
                            p_objValues.Item(l_strKey) = ""
                        Else
                            l_sbResult.Append("<crea>")
                            l_sbResult.Append(l_Data.GetValue(3, i))
                            l_sbResult.Append("</crea>")
                        End If

                        'Mod
                        l_strKey = "MOD_" & l_Data.GetValue(5, i).ToString.Trim & "_" & l_Data.GetValue(0, i).ToString.Trim
                        If p_objValues.ContainsKey(l_strKey) Then
                            l_sbResult.Append("<mod>")
                            l_sbResult.Append(p_objValues.Item(l_strKey))
                            l_sbResult.Append("</mod>")
                            p_objValues.Item(l_strKey) = ""
                        Else
                            l_sbResult.Append("<mod>")
                            l_sbResult.Append(l_Data.GetValue(4, i))
                            l_sbResult.Append("</mod>")
                        End If

                        'CREA NOK
                        l_strKey = "UCREA_" & l_Data.GetValue(5, i).ToString.Trim & "_" & l_Data.GetValue(0, i).ToString.Trim
                        If p_objValues.ContainsKey(l_strKey) Then
                            l_sbResult.Append("<ucrea>")
                            l_sbResult.Append(p_objValues.Item(l_strKey))
                            l_sbResult.Append("</ucrea>")
                            p_objValues.Item(l_strKey) = ""
                        Else
                            ' There is no database column behind UCREA or UMOD, so the element is
                            ' empty unless the request carries a value.
                            l_sbResult.Append("<ucrea></ucrea>")
                        End If

                        'MOD NOK
                        l_strKey = "UMOD_" & l_Data.GetValue(5, i).ToString.Trim & "_" & l_Data.GetValue(0, i).ToString.Trim
                        If p_objValues.ContainsKey(l_strKey) Then
                            l_sbResult.Append("<umod>")
                            l_sbResult.Append(p_objValues.Item(l_strKey))
                            l_sbResult.Append("</umod>")
                            p_objValues.Item(l_strKey) = ""
                        Else
                            l_sbResult.Append("<umod></umod>")
                        End If

                        l_sbResult.Append("</row>")
                    Next
                    l_sbResult.Append("</usr>")
                Else
                    l_oRs = Nothing
                End If

            End With

            ' On ajoute ce qui n'a pas été trouvé pour le réafficher au client
            l_sbResult.Append("<input>")
            'Crea
            l_enuValues = p_objValues.Keys.GetEnumerator

            ' Only values that were not blanked on this page remain, that is, keys for users
            ' outside the page. Example: if CREA_VP1_U is shown and cleared while CREA_VP1_W
            ' belongs to another page, only <item i="CREA_VP1_W"/> is written.
            While l_enuValues.MoveNext
                If l_enuValues.Current.ToString.Length > 6 Then
                    If String.Compare(l_enuValues.Current.ToString.Substring(0, 5), "CREA_") = 0 _
                        OrElse String.Compare(l_enuValues.Current.ToString.Substring(0, 4), "MOD_") = 0 _
                        OrElse String.Compare(l_enuValues.Current.ToString.Substring(0, 6), "UCREA_") = 0 _
                        OrElse String.Compare(l_enuValues.Current.ToString.Substring(0, 5), "UMOD_") = 0 _
                        Then
                        If p_objValues.Item(l_enuValues.Current.ToString) IsNot Nothing AndAlso _
                            Not String.IsNullOrEmpty(p_objValues.Item(l_enuValues.Current.ToString).ToString) Then
                            l_sbResult.Append("<item i=""")
                            l_sbResult.Append(l_enuValues.Current.ToString)
                            l_sbResult.Append("""/>")
                        End If
                    End If
                End If
            End While
            l_sbResult.Append("</input>")
            l_oCmd = Nothing
            ' The connection is closed only on success. Failures release it through FreeDbContext
            ' in the catch block.
            l_oConn.Close()
            l_oConn = Nothing
            ImplLstUsrCreaModBenef = l_sbResult.ToString

        Catch ex As Exception
            ' No transaction was opened here, so the trans argument keeps its default of 0 and no
            ' rollback happens.
            Call FreeDbContext(l_oRs, l_oCmd, l_oConn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[62002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[62002]" & ex.Message)
            End If
        Finally
            l_sbWhere = Nothing
            l_sbQuery = Nothing
            l_sbResult = Nothing
            l_sbWhereVp = Nothing
            l_enuValues = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Upserts the CREA flag for one user on the caller's command, so the write joins the caller's
    ''' open transaction. It counts the existing rows, then updates CREA or inserts a row with MOD
    ''' set to 0. p_strValue is appended unquoted as a numeric literal, and callers pass "1" or "0".
    ''' </summary>
    Private Sub m_SetUsrCreaBenef(ByVal p_strVuName As String, ByRef p_oCmd As ADODB.Command, ByVal p_strValue As String)
        Dim l_sbQuery As StringBuilder = New StringBuilder("", 256)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_blnUpdate As Boolean = False

        Try
            l_sbQuery.Append(" SELECT COUNT(*) AS CNT FROM MDTEMODCREABENEF WHERE VUNAME ='")
            l_sbQuery.Append(m_SqlQuote(p_strVuName))
            l_sbQuery.Append("'")
            p_oCmd.CommandText = l_sbQuery.ToString
            l_sbQuery.Remove(0, l_sbQuery.Length)

            l_oRs = p_oCmd.Execute

            ' Any count above zero, including duplicate rows for the same VUNAME, selects the
            ' UPDATE, which then changes all of them.
            If CInt(l_oRs.Fields("CNT").Value) > 0 Then l_blnUpdate = True
            l_oRs.Close()
            l_oRs = Nothing

            If l_blnUpdate Then
                l_sbQuery.Append("UPDATE MDTEMODCREABENEF SET CREA = ")
                l_sbQuery.Append(p_strValue)
                l_sbQuery.Append(" WHERE VUNAME = '")
                l_sbQuery.Append(m_SqlQuote(p_strVuName))
                l_sbQuery.Append("'")
            Else
                l_sbQuery.Append("INSERT INTO MDTEMODCREABENEF (VUNAME,CREA,MOD) VALUES ('")
                l_sbQuery.Append(m_SqlQuote(p_strVuName))
                l_sbQuery.Append("',")
                l_sbQuery.Append(p_strValue)
                l_sbQuery.Append(",0)")
            End If

            p_oCmd.CommandText = l_sbQuery.ToString
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            ' Frees only the local recordset. The command and connection belong to the caller,
            ' whose catch block closes them and rolls back.
            Call FreeDbContext(l_oRs, Nothing, Nothing)
            If Not WriteStackTrace() Then
                WriteStackTrace = True
                Call Me.RaiseComException("[62003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call Me.RaiseComException("[62003]" & ex.Message)
            End If
        Finally
            l_sbQuery = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of m_SetUsrCreaBenef for the MOD column. A new row gets CREA set to 0 and MOD set to
    ''' p_strValue, and errors are coded 62004.
    ''' </summary>
    Private Sub m_SetUsrModBenef(ByVal p_strVuName As String, ByRef p_oCmd As ADODB.Command, ByVal p_strValue As String)
        Dim l_sbQuery As StringBuilder = New StringBuilder("", 256)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_blnUpdate As Boolean = False

        Try
            l_sbQuery.Append(" SELECT COUNT(*) AS CNT FROM MDTEMODCREABENEF WHERE VUNAME ='")
            l_sbQuery.Append(m_SqlQuote(p_strVuName))
            l_sbQuery.Append("'")
            p_oCmd.CommandText = l_sbQuery.ToString
            l_sbQuery.Remove(0, l_sbQuery.Length)

            l_oRs = p_oCmd.Execute

            If CInt(l_oRs.Fields("CNT").Value) > 0 Then l_blnUpdate = True
            l_oRs.Close()
            l_oRs = Nothing

            If l_blnUpdate Then
                l_sbQuery.Append("UPDATE MDTEMODCREABENEF SET MOD = ")
                l_sbQuery.Append(p_strValue)
                l_sbQuery.Append(" WHERE VUNAME = '")
                l_sbQuery.Append(m_SqlQuote(p_strVuName))
                l_sbQuery.Append("'")
            Else
                l_sbQuery.Append("INSERT INTO MDTEMODCREABENEF (VUNAME,CREA,MOD) VALUES ('")
                l_sbQuery.Append(m_SqlQuote(p_strVuName))
                l_sbQuery.Append("',0,")
                l_sbQuery.Append(p_strValue)
                l_sbQuery.Append(")")
            End If

            p_oCmd.CommandText = l_sbQuery.ToString
            ' Runs without returning records. Any database error goes to the catch block and then
            ' up to the caller's transaction handling.
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            Call FreeDbContext(l_oRs, Nothing, Nothing)
            If Not WriteStackTrace() Then
                WriteStackTrace = True
                Call Me.RaiseComException("[62004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call Me.RaiseComException("[62004]" & ex.Message)
            End If
        Finally
            l_sbQuery = Nothing
        End Try
    End Sub
End Class
