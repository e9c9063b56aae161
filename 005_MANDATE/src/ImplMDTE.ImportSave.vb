Imports System.Text
Imports System.Math
Imports ADODB
Imports COMMONPAY
Imports Payment
Imports System.Globalization

Partial Public Class ImplMDTE
    Inherits BASE

#Region "Private Methods"

    ''' <summary>
    ''' Check if a value for a MANDATE object can be set/get
    ''' </summary>
    ''' <param name="p_strKey">The key of the value</param>
    ''' <param name="p_iMode">The get/set mode :
    ''' <list>
    ''' <item>1 means setting</item>
    ''' <item>2 means getting</item>
    ''' <item>3 means submitting</item>
    ''' <item>4 means updating</item>
    ''' </list>
    ''' </param>
    ''' <returns>True if the value can be set or get or submit or update, false otherwise</returns>
    Private Function m_CanGetValue(ByVal p_strKey As String, ByVal p_iMode As Integer) As Boolean

        ' The result stays False for any key not listed under the given mode. Any mode value other
        ' than 2, 3 or 4 (mode 1 included) falls through to the last list.
        m_CanGetValue = False

        ' Mode 2 is used by m_ImpMandatInDatabase as a modification. It leaves out the
        ' creation-only keys (VPNAME, VUNAME_CREA, FULLVUNAME_CREA, SOURCE, DATE_TIME_CREA,
        ' RANDOM) and STATUS, which that method writes in its own conditional statement. IDMANDAT
        ' is in no list at all, so it is never written as a column.
        If p_iMode = 2 Then
            Select Case p_strKey
                Case "MOTIF_LAST_MODIF", _
                        "REFERENCE", _
                        "REFBEFMIGR", _
                        "SCHEMASDD", _
                        "IDICS", _
                        "PAYE", _
                        "PAYEUR", _
                        "DATE_SIGN", _
                        "DATE_SIGN_WHERE", _
                        "RECURRENCE", _
                        "DATE_MIGR_FLAG", _
                        "DATE_MIGR", _
                        "CNT_NUM_ID", _
                        "CNT_DESC", _
                        "CNT_ID_DEB", _
                        "CNT_DEB_PAY_FOR_NAME", _
                        "CNT_DEB_PAY_FOR_ID", _
                        "CNT_CREAN_PAY_FOR_NAME", _
                        "CNT_CREAN_PAY_FOR_ID", _
                        "INFO_CPLT_BACK", _
                        "INFO_CPLT_OTHER", _
                        "INFO_CPLT_LANG", _
                        "VUNAME_LAST_ACTION", _
                        "FULLVUNAME_LAST_ACTION", _
                        "URLGEN", _
                        "PAYEUR_EMAIL", _
                        "PAYEUR_TELEPHONE"
                    m_CanGetValue = True
            End Select
        ElseIf p_iMode = 3 Then
            ' Mode 3 lets through only the modification reason and the last-action user names;
            ' every other key in the hashtable is ignored for this mode.
            Select Case p_strKey
                Case "MOTIF_LAST_MODIF", _
                        "VUNAME_LAST_ACTION", _
                        "FULLVUNAME_LAST_ACTION"
                    m_CanGetValue = True
            End Select
        ElseIf p_iMode = 4 Then
            ' Mode 4 accepts the mode 3 keys plus REFERENCE and IDICS.
            Select Case p_strKey
                Case "MOTIF_LAST_MODIF", _
                        "REFERENCE", _
                        "IDICS", _
                        "VUNAME_LAST_ACTION", _
                        "FULLVUNAME_LAST_ACTION"
                    m_CanGetValue = True
            End Select
        Else
            ' The creation list holds the five keys that m_ImpMandatInDatabase fills itself before
            ' the INSERT, plus VPNAME and STATUS. A key listed here but absent from the hashtable
            ' simply produces no column, because the list only filters the keys that are
            ' enumerated.
            Select Case p_strKey
                Case "VPNAME", _
                        "FULLVUNAME_CREA", _
                        "VUNAME_CREA", _
                        "SOURCE", _
                        "DATE_TIME_CREA", _
                        "RANDOM", _
                        "REFERENCE", _
                        "REFBEFMIGR", _
                        "SCHEMASDD", _
                        "IDICS", _
                        "PAYE", _
                        "PAYEUR", _
                        "DATE_SIGN", _
                        "DATE_SIGN_WHERE", _
                        "RECURRENCE", _
                        "DATE_MIGR_FLAG", _
                        "DATE_MIGR", _
                        "CNT_NUM_ID", _
                        "CNT_DESC", _
                        "CNT_ID_DEB", _
                        "CNT_DEB_PAY_FOR_NAME", _
                        "CNT_DEB_PAY_FOR_ID", _
                        "CNT_CREAN_PAY_FOR_NAME", _
                        "CNT_CREAN_PAY_FOR_ID", _
                        "INFO_CPLT_BACK", _
                        "INFO_CPLT_OTHER", _
                        "INFO_CPLT_LANG", _
                        "VUNAME_LAST_ACTION", _
                        "FULLVUNAME_LAST_ACTION", _
                        "STATUS", _
                        "URLGEN", _
                        "PAYEUR_EMAIL", _
                        "PAYEUR_TELEPHONE"
                    m_CanGetValue = True
            End Select
        End If

    End Function

    ''' <summary>
    ''' Allow to import a MANDAT in the database
    ''' </summary>
    ''' <param name="p_oHashMandatValue">The Hashtable wich contains the data of the MANDAT to import</param>
    ''' <param name="p_hwdRptRejectFile">The stream on the reject file</param>
    ''' <param name="p_intI">The line number in the transfer file at which the MANDAT was read</param>
    ''' <param name="p_oCmd">An ADODB.Command object with a connection already opened</param>
    ''' <param name="p_iMode">Modification or Creation Mode</param>
    ''' <param name="p_oHashMandatType">The Hashtable wich contains the fields types of MANDAT (CREATN or UPDTN)</param>
    ''' <param name="p_iNbOfCrea">Incremented if the MANDAT was created successfully in the DB.</param>
    ''' <param name="p_iNbOfMod">Incremented if the MANDAT was modified successfully in the DB.</param>
    ''' <returns>True if the MANDAT was imported with no error, false otherwise</returns>
    Private Function m_ImpMandatInDatabase(ByRef p_oHashMandatValue As Hashtable, _
                                           ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
                                           ByVal p_intI As Integer, _
                                           ByRef p_oCmd As ADODB.Command, _
                                           ByVal p_iMode As Integer, _
                                           ByRef p_oHashMandatType As Hashtable, _
                                           ByRef p_iNbOfCrea As Integer, _
                                           ByRef p_iNbOfMod As Integer) As Boolean


        ' In modification mode this buffer holds "KEY=value" pairs; in creation mode it holds bare
        ' column names. l_objValues is used only for creation. It is filled in the same
        ' enumeration pass, so its nth value matches the nth column.
        Dim l_objFields As New StringBuilder("", 2048)
        Dim l_objValues As New StringBuilder("", 2048)
        Dim l_strCurrentValue As String = ""
        Dim l_enuHashEnumerator As IDictionaryEnumerator = Nothing
        Dim l_strbSqlQuery As New StringBuilder("", 4096)
        Dim l_strDate As String
        Dim l_strLastAction As String
        Dim l_dtaDateTime As System.DateTime
        Dim l_objRandom As System.Random
        Dim l_strRandom As String
        l_dtaDateTime = New System.DateTime
        l_objRandom = New System.Random
        Dim l_lSeq As Long = 0

        ' True is assigned only after every statement of the chosen branch has executed.
        m_ImpMandatInDatabase = False

        Try

            ' Modes 2, 3 and 4 update the existing row found by IDMANDAT and VPNAME; any other
            ' mode inserts a new row. In modification mode, the hashtable must contain IDMANDAT,
            ' VPNAME and STATUS. A missing key gives Nothing from the Hashtable indexer, and its
            ' ToString throws, which is reported as error 61016.
            If p_iMode = 2 OrElse p_iMode = 3 OrElse p_iMode = 4 Then

                ' MODIFICATION
                l_enuHashEnumerator = p_oHashMandatValue.GetEnumerator

                ' Hashtable enumeration order is unspecified, so the order of the SET pairs can
                ' vary; this does not matter for an UPDATE.
                While (l_enuHashEnumerator.MoveNext())

                    If (m_CanGetValue(l_enuHashEnumerator.Key.ToString(), p_iMode)) Then
                        l_strCurrentValue = l_enuHashEnumerator.Value.ToString

                        ' Empty values are skipped, so a modification never blanks a column from
                        ' an empty input field. A value of Nothing would throw at ToString just
                        ' above.
                        If Not String.IsNullOrEmpty(l_strCurrentValue) Then

                            ' The type stored under the same key in p_oHashMandatType drives
                            ' FormatValue. That table must contain every key that passes the
                            ' filter. The formatted text goes into the SET clause as-is, so it has
                            ' to be a complete SQL literal.
                            FormatValue(l_strCurrentValue, p_oHashMandatType(l_enuHashEnumerator.Key.ToString()).ToString)
                            ' The first pair gets no leading comma. For example, MOTIF_LAST_MODIF
                            ' then REFERENCE yields "MOTIF_LAST_MODIF=<v1>,REFERENCE=<v2>".
                            If l_objFields.Length = 0 Then
                                l_objFields.Append(l_enuHashEnumerator.Key.ToString)
                                l_objFields.Append("=")
                                l_objFields.Append(l_strCurrentValue)
                            Else
                                l_objFields.Append(",")
                                l_objFields.Append(l_enuHashEnumerator.Key.ToString)
                                l_objFields.Append("=")
                                l_objFields.Append(l_strCurrentValue)
                            End If

                        End If

                    End If

                End While

                If p_iMode = 4 Then
                    l_strLastAction = "ID_LAST_ACTION = 15"
                ElseIf p_iMode = 3 Then
                    l_strLastAction = "ID_LAST_ACTION = 16"
                Else
                    l_strLastAction = "ID_LAST_ACTION = 1"
                End If

                ' ID_LAST_ACTION is always in the SET list, so the statement stays valid even when
                ' no field passed the filter.
                l_strbSqlQuery.Append(" UPDATE MDTMASTER SET ")
                l_strbSqlQuery.Append(l_strLastAction)
                If l_objFields.Length > 0 Then
                    l_strbSqlQuery.Append(",")
                    l_strbSqlQuery.Append(l_objFields.ToString)
                End If
                ' The two placeholders are bound in order by m_ExecuteWithParameters: IDMANDAT
                ' first, then VPNAME.
                l_strbSqlQuery.Append(" WHERE IDMANDAT = ? AND VPNAME = ?")

                m_ExecuteWithParameters(p_oCmd, l_strbSqlQuery.ToString, _
                                        p_oHashMandatValue.Item("IDMANDAT").ToString, _
                                        p_oHashMandatValue.Item("VPNAME").ToString)
                ' The builder is emptied so the next statement starts from scratch.
                l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)

                'changement du statut du mandat en cas de changement
                l_strbSqlQuery.Append("UPDATE MDTMASTER SET ")
                ' The status change is a separate statement. Its WHERE STATUS <> ? makes it affect
                ' no row when the stored status already equals the new one, so its ID_LAST_ACTION
                ' code is written only on a real status change. Parameter order: new status for
                ' SET, new status again for the comparison, IDMANDAT, VPNAME.
                l_strbSqlQuery.Append("STATUS=?")
                If p_iMode = 4 Then
                    l_strbSqlQuery.Append(",ID_LAST_ACTION = 11")
                ElseIf p_iMode = 3 Then
                    l_strbSqlQuery.Append(",ID_LAST_ACTION = 12")
                Else
                    l_strbSqlQuery.Append(",ID_LAST_ACTION = 1")
                End If
                l_strbSqlQuery.Append(" WHERE STATUS <> ? AND IDMANDAT = ? AND VPNAME = ?")

                m_ExecuteWithParameters(p_oCmd, l_strbSqlQuery.ToString, _
                                        p_oHashMandatValue.Item("STATUS").ToString, _
                                        p_oHashMandatValue.Item("STATUS").ToString, _
                                        p_oHashMandatValue.Item("IDMANDAT").ToString, _
                                        p_oHashMandatValue.Item("VPNAME").ToString)
                l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)

                ' This runs on every modification and overwrites the codes set by the two
                ' statements above. After a successful modification, the stored ID_LAST_ACTION is
                ' therefore 17 and PDF is NULL.
                l_strbSqlQuery.Append(" UPDATE MDTMASTER SET PDF = NULL, ID_LAST_ACTION = 17 WHERE IDMANDAT = ? AND VPNAME = ?")

                m_ExecuteWithParameters(p_oCmd, l_strbSqlQuery.ToString, _
                                        p_oHashMandatValue.Item("IDMANDAT").ToString, _
                                        p_oHashMandatValue.Item("VPNAME").ToString)
                l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)

                ' The counter is incremented only after all three UPDATEs have executed without an
                ' exception.
                p_iNbOfMod = p_iNbOfMod + 1
            Else

                ' CREATION
                l_dtaDateTime = DateTime.Now
                ' The format string yields an ODBC timestamp escape of the form {ts 'yyyy-MM-dd
                ' HH:mm:ss'}, with invariant-culture digits and separators. Because it is already
                ' a literal, DATE_TIME_CREA is excluded from FormatValue below. It is also reused
                ' to find the new row again.
                l_strDate = l_dtaDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
                ' Masking with Integer.MaxValue makes the upper bound non-negative, so Next
                ' returns a value from 0 up to one less than that bound (0 when the bound is 0).
                ' Together with the timestamp, it marks the inserted row.
                l_strRandom = l_objRandom.Next(l_objRandom.GetHashCode And Integer.MaxValue).ToString

                ' These keys are written into the caller's hashtable, so the caller sees them
                ' after the call. All five are in the creation list, which guarantees the column
                ' list is never empty.
                p_oHashMandatValue.Item("VUNAME_CREA") = User_Name
                p_oHashMandatValue.Item("FULLVUNAME_CREA") = FullUser_Name
                p_oHashMandatValue.Item("DATE_TIME_CREA") = l_strDate
                p_oHashMandatValue.Item("RANDOM") = l_strRandom
                p_oHashMandatValue.Item("SOURCE") = "1"

                l_enuHashEnumerator = p_oHashMandatValue.GetEnumerator

                While (l_enuHashEnumerator.MoveNext())

                    If (m_CanGetValue(l_enuHashEnumerator.Key.ToString(), p_iMode)) Then
                        l_strCurrentValue = l_enuHashEnumerator.Value.ToString

                        ' Unlike in modification, empty values are not skipped here: every allowed
                        ' key present in the hashtable becomes a column with a value.
                        If l_objFields.Length = 0 Then
                            l_objFields.Append(l_enuHashEnumerator.Key.ToString)
                        Else
                            l_objFields.Append(",")
                            l_objFields.Append(l_enuHashEnumerator.Key.ToString)
                        End If

                        ' All other values pass through FormatValue with their declared type, so
                        ' each one becomes a SQL literal in the VALUES list.
                        If String.Compare(l_enuHashEnumerator.Key.ToString, "DATE_TIME_CREA") <> 0 Then
                            FormatValue(l_strCurrentValue, p_oHashMandatType(l_enuHashEnumerator.Key.ToString()).ToString)
                        End If
                        If l_objValues.Length = 0 Then
                            l_objValues.Append(l_strCurrentValue)
                        Else
                            l_objValues.Append(",")
                            l_objValues.Append(l_strCurrentValue)
                        End If

                    End If

                End While

                ' ID_LAST_ACTION with value 14 is placed first, which is why a literal comma
                ' follows it. The column list is never empty at this point, so the comma is always
                ' followed by a column.
                l_strbSqlQuery.Append(" INSERT INTO MDTMASTER (ID_LAST_ACTION,")
                l_strbSqlQuery.Append(l_objFields.ToString)
                l_strbSqlQuery.Append(") VALUES (14,")
                l_strbSqlQuery.Append(l_objValues)
                l_strbSqlQuery.Append(")")

                p_oCmd.CommandText = l_strbSqlQuery.ToString
                l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)

                ' The INSERT carries its values as literals, so no parameters are appended to the
                ' command.
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' REFERENCE must be present in creation mode, or ToString throws. When it contains
                ' the token, the token is replaced by the new row's IDMANDAT. The row is located
                ' by the timestamp and random pair, and ORDER BY IDMANDAT DESC takes the highest
                ' id if several rows share that pair.
                If p_oHashMandatValue.Item("REFERENCE").ToString.Contains("$000SEQ000$") Then
                    l_strbSqlQuery.Append("SELECT IDMANDAT FROM MDTMASTER WHERE DATE_TIME_CREA = ")
                    l_strbSqlQuery.Append(l_strDate)
                    l_strbSqlQuery.Append(" AND RANDOM = ")
                    l_strbSqlQuery.Append(l_strRandom)
                    l_strbSqlQuery.Append(" ORDER BY IDMANDAT DESC")
                    p_oCmd.CommandText = l_strbSqlQuery.ToString
                    Dim l_rsSeq As ADODB.Recordset = p_oCmd.Execute()
                    l_lSeq = CType(l_rsSeq.Fields(0).Value, Long)
                    l_rsSeq.Close()
                    l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)
                    ' The replacement is done in the database with N'' Unicode literals, and the
                    ' row is restricted to the current Entity_Name with quotes doubled. For
                    ' example, REFERENCE "ABC$000SEQ000$" with new id 1234 becomes "ABC1234".
                    l_strbSqlQuery.Append("UPDATE MDTMASTER SET REFERENCE = replace(REFERENCE,N'$000SEQ000$',N'")
                    l_strbSqlQuery.Append(l_lSeq)
                    l_strbSqlQuery.Append("'), ID_LAST_ACTION = 18 WHERE IDMANDAT = ")
                    l_strbSqlQuery.Append(l_lSeq)
                    l_strbSqlQuery.Append(" AND VPNAME = '")
                    l_strbSqlQuery.Append(Entity_Name.Replace("'", "''"))
                    l_strbSqlQuery.Append("'")
                    p_oCmd.CommandText = l_strbSqlQuery.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    l_strbSqlQuery.Remove(0, l_strbSqlQuery.Length)
                    ' The same replacement is applied to the hashtable, so the caller sees the
                    ' final reference that was stored.
                    p_oHashMandatValue.Item("REFERENCE") = p_oHashMandatValue.Item("REFERENCE").ToString.Replace("$000SEQ000$", l_lSeq.ToString)
                End If

                p_iNbOfCrea = p_iNbOfCrea + 1

            End If

            m_ImpMandatInDatabase = True

        Catch err As Exception
            ' The stack trace, wrapped in HTML comment markers, is appended only while
            ' WriteStackTrace is False. After the first report, later errors carry only the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61016]" & err.Message & "<!--" & err.StackTrace & "-->")
            Else
                RaiseComException("[61016]" & err.Message)
            End If

        Finally
            l_objFields = Nothing
            l_objValues = Nothing
            l_strbSqlQuery = Nothing
            l_strDate = Nothing
            l_strRandom = Nothing
            l_dtaDateTime = Nothing
            l_objRandom = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Each value is bound as a Unicode input parameter in the order given, matching the ?
    ''' placeholders from left to right. A value of Nothing would throw at Length.
    ''' </summary>
    Private Sub m_ExecuteWithParameters(ByRef p_oCmd As ADODB.Command, ByVal p_strSql As String, ByVal ParamArray p_aValues() As String)
        p_oCmd.CommandText = p_strSql
        Try
            For Each l_strValue As String In p_aValues
                ' Math.Max gives an empty string a size of 1 instead of 0, so empty values can
                ' still be bound.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, _
                                         ADODB.ParameterDirectionEnum.adParamInput, _
                                         Math.Max(1, l_strValue.Length), l_strValue))
            Next
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        Finally
            ' The parameters are removed even when Execute fails. The same command object is
            ' reused for the next statement, and leftover parameters would shift the bindings of
            ' the next call.
            While p_oCmd.Parameters.Count > 0
                p_oCmd.Parameters.Delete(0)
            End While
        End Try
    End Sub


#Region "GET MODIFICATION RIGHTS"
    ''' <summary>
    ''' Reads the current User_Name's row from MDTEMODCREABENEF and reports two permission codes
    ''' through the ByRef arguments. p_strModifType decides which code a modification right maps to.
    ''' </summary>
    Private Sub m_GetUsrBenefRight(ByRef p_oCmd As ADODB.Command, ByRef p_iCanCreaBenef As Short, ByRef p_iCanModifBenef As Short, ByVal p_strModifType As String)

        ''Database object for SQL querying
        Dim l_strSQLQuery As New StringBuilder("", 1024)
        Dim l_rs_ADO As ADODB.Recordset = Nothing

        Try

            ' Both outputs default to 3; they keep this value when the user has no row or a flag
            ' is not 1.
            p_iCanCreaBenef = 3
            p_iCanModifBenef = 3

            l_strSQLQuery.Append("SELECT CREA,MOD FROM MDTEMODCREABENEF WHERE VUNAME = '")
            l_strSQLQuery.Append(User_Name.Replace("'", "''"))
            l_strSQLQuery.Append("'")
            p_oCmd.CommandText = l_strSQLQuery.ToString
            l_rs_ADO = p_oCmd.Execute
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

            ' Only the first returned row is read. A NULL in CREA or MOD makes CInt throw, which
            ' lands in the Catch.
            If Not l_rs_ADO.EOF Then
                ' MOD = 1 gives 2 when the modification type is exactly "DEBTOR" (case-sensitive
                ' comparison), and 1 otherwise. For example, a row with CREA = 1 and MOD = 0
                ' yields 1 for creation and 3 for modification.
                If CInt(l_rs_ADO.Fields("MOD").Value) = 1 Then
                    If String.Compare(p_strModifType, "DEBTOR") = 0 Then
                        p_iCanModifBenef = 2
                    Else
                        p_iCanModifBenef = 1
                    End If
                End If
                If CInt(l_rs_ADO.Fields("CREA").Value) = 1 Then
                    p_iCanCreaBenef = 1
                End If
            End If

            l_rs_ADO.Close()
            l_rs_ADO = Nothing
        Catch err As Exception
            ' Only the recordset is passed on. The command and connection arguments are fresh
            ' Nothing locals, so p_oCmd is not among the objects handed over.
            Dim l_oCmd As ADODB.Command = Nothing
            Dim l_oCnx As ADODB.Connection = Nothing
            FreeDbContext(l_rs_ADO, l_oCmd, l_oCnx, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[61032]" & err.Message & "<!--" & err.StackTrace & "-->")
            Else
                RaiseComException("[61032]" & err.Message)
            End If
        Finally
            l_strSQLQuery = Nothing
        End Try
    End Sub

#End Region

#End Region

End Class
