' Builds an XML fragment listing the status history of one remittance that belongs to a given file
' identifier. The function opens an ADODB connection, runs the security check, queries status rows
' joined through PAYCORRID, and writes each row as an item element with date, status code, full
' name and cause. On success, the read runs inside a transaction that is rolled back. On error,
' FreeDbContext releases the database objects and an error tagged 26007 is raised.
Imports System.Text
Imports ADODB

Partial Public Class ImplWMHST
    Inherits WEBMONITOR.BASE

#Region "Implémentation de la fonctionnalité ImplPayHstRmStatusList"
    Public Function ImplPayHstRmStatusList(ByVal p_strHstId As String, ByVal p_strIdRemise As String) As String

        Dim objXmlOut As New System.Text.StringBuilder("", 4096)
        Dim sbSQL As New System.Text.StringBuilder("", 1024)
        Dim objConn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing

        Dim sLocalDate As String, i As Integer, lCtx As Integer
        lCtx = 0

        ImplPayHstRmStatusList = ""
        Try

            InitCommand(objCmd, True)

            objConn.CursorLocation = CursorLocationEnum.adUseClient
            If (Dsn_FiType = 1) Then
                objConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If

            objConn.Open(Dsn_Fi)

            InitConnection(objConn)

            objCmd.ActiveConnection = objConn

            ' lCtx keeps the value returned by BeginTrans so that FreeDbContext can unwind the
            ' transaction if a later step throws.
            lCtx = objConn.BeginTrans()

            ' Runs against the same command and connection before the query text is set.
            m_TestSecurity(objCmd, p_strHstId, "", "")
            sbSQL.Append(" select distinct STATUS_REMISE.IDREMISE,STATUS_REMISE.STATUS,STATUS_REMISE.STATUS_DATE,STATUS_REMISE.STATUS_FULLVUNAME,STATUS_REMISE.CAUSE ")
            sbSQL.Append(" from STATUS_REMISE,REMISE,(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            ' Both identifiers are parsed as Long with the invariant culture before they are
            ' appended. Non-numeric input throws here, before any query runs, and only a formatted
            ' integer reaches the SQL text.
            sbSQL.Append(Long.Parse(p_strHstId, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture))
            sbSQL.Append(") P where REMISE.IDREMISE=STATUS_REMISE.IDREMISE AND REMISE.IDREMISE=")
            sbSQL.Append(Long.Parse(p_strIdRemise, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture))
            sbSQL.Append(" AND REMISE.IDREMISE = P.IDREMISE ")
            sbSQL.Append(" order by STATUS_REMISE.STATUS_DATE DESC")

            objCmd.CommandText = sbSQL.ToString()

            objRs = objCmd.Execute()
            objXmlOut.Append("<srm>")

            While Not objRs.EOF

                ' The numeric status is kept so the CAUSE branch below can pick its rendering.
                i = CInt(objRs.Fields("STATUS").Value)
                objXmlOut.Append("<item i=""")
                objXmlOut.Append(objRs.Fields("IDREMISE").Value)
                objXmlOut.Append(""">")

                ' Locale 1033 gets month-first dates and any other locale gets day-first dates.
                ' For 5 March at 14:07:09, that gives 03/05/… 14:07:09 versus 05/03/… 14:07:09.
                If GetThreadLocale() = 1033 Then
                    sLocalDate = CDate(objRs.Fields("STATUS_DATE").Value).ToString("MM/dd/yyyy HH:mm:ss")
                Else
                    sLocalDate = CDate(objRs.Fields("STATUS_DATE").Value).ToString("dd/MM/yyyy HH:mm:ss")
                End If


                objXmlOut.Append("<sd>")
                objXmlOut.Append(sLocalDate)
                objXmlOut.Append("</sd>")
                objXmlOut.Append("<s>")
                objXmlOut.Append(objRs.Fields("STATUS").Value)
                objXmlOut.Append("</s>")
                ' Text values go inside CDATA, so they are written without XML escaping.
                objXmlOut.Append("<sf><![CDATA[")
                objXmlOut.Append(objRs.Fields("STATUS_FULLVUNAME").Value)
                objXmlOut.Append("]]></sf>")

                ' A null cause still yields an empty sc element, so every item has the same child
                ' elements.
                If objRs.Fields("CAUSE").Value Is System.DBNull.Value Then
                    objXmlOut.Append("<sc><![CDATA[]]></sc>")
                Else
                    ' Only status codes 3001 to 3009 inclusive are rewritten. Select Case True
                    ' applies the first matching prefix only. Replace swaps every occurrence of
                    ' that prefix, so "MT011 x" becomes "SWIFT x" before TranslateCause runs.
                    If (i >= 3001 AndAlso i <= 3009) Then
                        Dim str As String = objRs.Fields("CAUSE").Value.ToString()
                        Select Case True
                            Case str.StartsWith("ACK SWIFT") : str = str.Replace("ACK SWIFT", "SWIFT")
                            Case str.StartsWith("MT010") : str = str.Replace("MT010", "SWIFT")
                            Case str.StartsWith("MT011") : str = str.Replace("MT011", "SWIFT")
                            Case str.StartsWith("MT019") : str = str.Replace("MT019", "SWIFT")
                        End Select
                        objXmlOut.Append("<sc><![CDATA[")
                        objXmlOut.Append(MyBase.TranslateCause(str))
                        objXmlOut.Append("]]></sc>")
                    Else
                        objXmlOut.Append("<sc><![CDATA[")
                        objXmlOut.Append(objRs.Fields("CAUSE").Value)
                        objXmlOut.Append("]]></sc>")
                    End If
                End If
                objXmlOut.Append("</item>")
                objRs.MoveNext()
            End While
            objXmlOut.Append("</srm>")

            objRs = Nothing
            objCmd = Nothing

            ' Rolling back rather than committing ends a transaction that only framed reads.
            objConn.RollbackTrans()

            objConn.Close()
            objConn = Nothing

            ImplPayHstRmStatusList = objXmlOut.ToString()


        Catch e As Exception
            objXmlOut = Nothing

            FreeDbContext(objRs, objCmd, objConn, lCtx)

            ' Only the first error, while WriteStackTrace is still False, carries the stack trace
            ' inside an XML comment. After that the flag stays True and later errors carry only
            ' the message.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[26007]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26007]" & e.Message)
            End If
        Finally
            sbSQL = Nothing

        End Try

    End Function
#End Region
End Class
