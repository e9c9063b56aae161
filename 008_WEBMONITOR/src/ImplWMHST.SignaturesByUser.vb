' Answers history queries about the current user's signatures. Each query joins WMSTATUS_S_TFI to
' WMFILEDE and keeps only status rows whose STATUS_VUNAME is the user and whose status lies in
' 11018–11027 or 11031–11036. The selector argument picks one of five shapes: a count and total, a
' list of files for a period, a per-day and per-week count summary, or the detail rows behind one
' cell of that summary. The period filters come from the shared helpers m_GetDayRq and
' AppendWeekFilter, which append to the SQL being built. Every query runs on one client-cursor ADO
' connection to Dsn_Fi, opened and closed inside the call.
Option Strict Off
Option Explicit On


Imports ADODB
Imports WEBMONITOR.Constantes
Imports WEBMONITOR.Declarations
Imports System.Text

Partial Public Class ImplWMHST
    Inherits WEBMONITOR.BASE

    ''' <summary>
    ''' The branch is chosen by p_strDateTime. "-1" gives "count;total" for day offset 0. "0", "1",
    ''' "7" and "14" give file rows without a root element. "*" gives the summary counts with the
    ''' weekday. Any other value must be a "d-i" key that addresses one cell of that summary. Any
    ''' key that is not recognised raises ERROR2.
    ''' </summary>
    Public Function ImplHstSignByUsr(ByVal p_strDateTime As String) As String

        Dim l_sbSQL As New StringBuilder("", 1024)
        ' This holds the count query without its date filter, so the "*" branch can repeat it once
        ' per day and once per week inside a single UNION ALL.
        Dim l_sbSQL2 As New StringBuilder("", 1024)

        Dim l_rs As Recordset = Nothing
        Dim l_sbResult As New StringBuilder("", 4096)

        Dim cn As Connection = New Connection
        Dim cmd As Command = New Command
        Dim i As Integer
        Dim l_dblAmount As Double
        ' This stays at -1 until the "*" branch reads the weekday from the database.
        Dim l_iNbDay As Integer = -1

        ' The only other assignment happens after all queries succeed, so any path that ends
        ' without reaching it returns an empty string.
        ImplHstSignByUsr = ""

        Try

            InitCommand(cmd, True)

            ' The client cursor location must be set before Open so that it applies to the
            ' recordsets this connection returns.
            cn.CursorLocation = CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            InitConnection(cn)

            cmd.ActiveConnection = cn

            If p_strDateTime = "-1" Then

                l_sbSQL2.Append("SELECT COUNT(*) AS CN, SUM(AMOUNT) AS TOTAL FROM WMSTATUS_S_TFI,WMFILEDE WMFILE WHERE WMSTATUS_S_TFI.STATUS_VUNAME = '")
                ' Single quotes in the user name are doubled so that the name stays inside the
                ' quoted SQL literal.
                l_sbSQL2.Append(Replace(User_Name, "'", "''"))
                l_sbSQL2.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027) OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036)) AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

                l_sbSQL.Append(l_sbSQL2.ToString())

                ' The day filter for offset 0 is added after the copied count query.
                m_GetDayRq(0, l_sbSQL, True)

                Dim l_iCN As Integer = 0
                l_dblAmount = 0

                cmd.CommandText = l_sbSQL.ToString()
                ' The builder is emptied once its text is in CommandText, so the next statement
                ' built in it starts fresh.
                l_sbSQL.Remove(0, l_sbSQL.Length)

                l_rs = cmd.Execute

                ' If no row comes back, the result stays empty rather than "0;0".
                If Not l_rs.EOF() Then
                    l_iCN = l_rs.Fields.Item("CN").Value
                    ' With zero matching rows, SUM yields NULL, so TOTAL is read only when the
                    ' count is non-zero and the amount stays 0 otherwise. For example, 3 rows
                    ' totalling 1250.5 give "3;1250.5". The double is written with the current
                    ' culture's decimal separator.
                    If l_iCN <> 0 Then
                        l_dblAmount = l_rs.Fields.Item("TOTAL").Value
                    End If
                    l_sbResult.Append(l_iCN)
                    l_sbResult.Append(";")
                    l_sbResult.Append(l_dblAmount)
                End If

                l_rs.Close()
                l_rs = Nothing

            ElseIf p_strDateTime = "0" Or p_strDateTime = "1" Or p_strDateTime = "7" Or p_strDateTime = "14" Then

                ' DISTINCT collapses the repeated file rows that arise when one file has several
                ' qualifying statuses with the same date.
                l_sbSQL.Append("SELECT DISTINCT WMFILE.REFTFI, WMFILE.AMOUNT, WMFILE.DEVREF, WMSTATUS_S_TFI.STATUS_DATE FROM WMSTATUS_S_TFI,WMFILEDE WMFILE  WHERE WMFILE.REFTFI IS NOT NULL AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI AND WMSTATUS_S_TFI.STATUS_VUNAME = '")
                l_sbSQL.Append(Replace(User_Name, "'", "''"))
                l_sbSQL.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027) OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))")

                Select Case p_strDateTime

                    ' Only the day offsets 0 and 1 pass True to m_GetDayRq; the 7 and 14 periods
                    ' pass False.
                    Case "0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "7"
                        m_GetDayRq(7, l_sbSQL, False)
                    Case "14"
                        m_GetDayRq(14, l_sbSQL, False)
                    Case Else
                        ' The enclosing ElseIf already limits the value to these four keys, so
                        ' this case is not reached from this branch.
                        RaiseComException(ERROR2)

                End Select

                ' The newest status date comes first, and reference, amount and currency break
                ' ties.
                l_sbSQL.Append(" ORDER BY WMSTATUS_S_TFI.STATUS_DATE DESC, WMFILE.REFTFI, WMFILE.AMOUNT, WMFILE.DEVREF")

                cmd.CommandText = l_sbSQL.ToString()
                l_sbSQL.Remove(0, l_sbSQL.Length)
                l_rs = cmd.Execute
                While Not l_rs.EOF()

                    l_sbResult.Append("<row>")

                    l_sbResult.Append("<ref>")
                    l_sbResult.Append(l_rs.Fields.Item("REFTFI").Value.ToString())
                    l_sbResult.Append("</ref>")

                    l_sbResult.Append("<amount>")
                    ' The stored amount is parsed with AmountToDbl, rounded to 3 decimals, then
                    ' formatted for the file's currency from DEVREF.
                    l_sbResult.Append(FormatISOAmount(l_rs.Fields.Item("DEVREF").Value.ToString(), Math.Round(AmountToDbl(l_rs.Fields.Item("AMOUNT").Value.ToString()), 3)))
                    l_sbResult.Append("</amount>")

                    l_sbResult.Append("<refcurrency>")
                    l_sbResult.Append(l_rs.Fields.Item("DEVREF").Value.ToString())
                    l_sbResult.Append("</refcurrency>")

                    ' Each row carries the status fragment that ImplHstMobileStatus builds for the
                    ' same reference, called with "-1".
                    l_sbResult.Append(ImplHstMobileStatus(l_rs.Fields.Item("REFTFI").Value.ToString(), "-1"))

                    l_sbResult.Append("</row>")
                    l_rs.MoveNext()
                End While

                l_rs.Close()
                l_rs = Nothing

            ElseIf p_strDateTime = "*" Then

                ' Both variants return the weekday numbered Monday = 1 through Sunday = 7. Oracle
                ' gets it by decoding the American day abbreviation.
                If Dsn_FiType = DatabaseType.WM_ORACLE Then
                    l_sbSQL.Append("select to_number(decode(to_char(SYSDATE,'DY','NLS_DATE_LANGUAGE=AMERICAN'),'MON','1','TUE','2','WED','3','THU','4','FRI','5','SAT','6','SUN','7')) AS DAY_OF_WEEK from DUAL")
                Else
                    ' When the week starts on Sunday, DATEPART counts Monday as 2 and Sunday as 1,
                    ' so the value is shifted to make Monday 1 and Sunday 7.
                    l_sbSQL.Append("select CASE WHEN @@DATEFIRST = 7 THEN ((DATEPART( weekday, getdate()) + 5) % 7) + 1 ELSE DATEPART( weekday, getdate()) END AS DAY_OF_WEEK")
                End If

                cmd.CommandText = l_sbSQL.ToString()
                l_sbSQL.Remove(0, l_sbSQL.Length)

                l_rs = cmd.Execute()

                ' The weekday decides how many day-offset counts go into the summary query below.
                l_iNbDay = l_rs.Fields.Item("DAY_OF_WEEK").Value

                l_rs.Close()
                l_rs = Nothing


                l_sbSQL2.Append("SELECT COUNT(*) AS CN FROM WMSTATUS_S_TFI,WMFILEDE WMFILE  WHERE WMSTATUS_S_TFI.STATUS_VUNAME = '")
                l_sbSQL2.Append(Replace(User_Name, "'", "''"))
                l_sbSQL2.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027) OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036)) AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

                ' For weekday n, one count per day offset 0 to n-1 is chained with UNION ALL. For
                ' example, Wednesday (3) adds offsets 0, 1 and 2. Each part ends with UNION ALL
                ' because the week parts always follow. A weekday outside 1–7 raises ERROR1.
                Select Case l_iNbDay
                    Case 1

                        l_sbSQL.Append(l_sbSQL2.ToString())
                        m_GetDayRq(0, l_sbSQL, True)
                        l_sbSQL.Append(" UNION ALL ")

                    Case 2

                        For i = 0 To 1
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case 3

                        For i = 0 To 2
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case 4

                        For i = 0 To 3
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case 5

                        For i = 0 To 4
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case 6

                        For i = 0 To 5
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case 7

                        For i = 0 To 6
                            l_sbSQL.Append(l_sbSQL2.ToString())
                            m_GetDayRq(i, l_sbSQL, True)
                            l_sbSQL.Append(" UNION ALL ")
                        Next

                    Case Else

                        RaiseComException(ERROR1)

                End Select

                ' Three week counts follow the day counts, with AppendWeekFilter 1 to 3. Only the
                ' last part omits the UNION ALL. With weekday n the statement therefore holds n +
                ' 3 count queries, for example 6 on a Wednesday.
                For i = 1 To 3
                    l_sbSQL.Append(l_sbSQL2.ToString())
                    AppendWeekFilter(i, l_sbSQL)
                    If i <> 3 Then
                        l_sbSQL.Append(" UNION ALL ")
                    End If
                Next

                cmd.CommandText = l_sbSQL.ToString()
                l_sbSQL.Remove(0, l_sbSQL.Length)

                l_rs = cmd.Execute()

                ' The weekday is returned so the caller can build the "d-i" keys that the last
                ' branch expects.
                l_sbResult.Append("<hstsignusr dow=""")
                l_sbResult.Append(l_iNbDay)
                l_sbResult.Append(""">")

                ' The loop counter is reused as the cell index. Rows are numbered 0 upward in the
                ' order they are read.
                i = 0
                While Not l_rs.EOF()
                    l_sbResult.Append("<cn i=""")
                    l_sbResult.Append(i)
                    l_sbResult.Append(""">")
                    ' Each cell gets the count of one UNION ALL part.
                    l_sbResult.Append(l_rs.Fields.Item("CN").Value)
                    l_sbResult.Append("</cn>")
                    i = i + 1
                    l_rs.MoveNext()
                End While
                l_sbResult.Append("</hstsignusr>")

                l_rs.Close()
                l_rs = Nothing

            Else

                ' Unlike the list branch, these detail rows carry the file's external reference,
                ' transaction count, status, status date and IDFIC, with no DISTINCT.
                l_sbSQL.Append("SELECT WMFILE.REFTFI,WMFILE.REFEXT,WMFILE.NBR_TRANS,WMFILE.AMOUNT,WMFILE.DEVREF,WMSTATUS_S_TFI.STATUS,WMSTATUS_S_TFI.STATUS_DATE,WMFILE.IDFIC FROM WMSTATUS_S_TFI,WMFILEDE WMFILE  WHERE WMFILE.REFTFI IS NOT NULL AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI AND WMSTATUS_S_TFI.STATUS_VUNAME = '")
                l_sbSQL.Append(Replace(User_Name, "'", "''"))
                l_sbSQL.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027) OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))")

                ' A key "d-i" names cell i of a summary built with weekday d, and it reproduces
                ' that cell's filter. An index below d is day offset i. Indexes d, d+1 and d+2 are
                ' weeks 1, 2 and 3. For example, "5-6" is 5 + 1, so it selects week 2, which is
                ' exactly cell 6 of the "*" output on a Friday.
                Select Case p_strDateTime

                    Case "1-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "2-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "3-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "4-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "5-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "6-0"
                        m_GetDayRq(0, l_sbSQL, True)
                    Case "7-0"
                        m_GetDayRq(0, l_sbSQL, True)

                    Case "2-1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "3-1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "4-1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "5-1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "6-1"
                        m_GetDayRq(1, l_sbSQL, True)
                    Case "7-1"
                        m_GetDayRq(1, l_sbSQL, True)

                    Case "3-2"
                        m_GetDayRq(2, l_sbSQL, True)
                    Case "4-2"
                        m_GetDayRq(2, l_sbSQL, True)
                    Case "5-2"
                        m_GetDayRq(2, l_sbSQL, True)
                    Case "6-2"
                        m_GetDayRq(2, l_sbSQL, True)
                    Case "7-2"
                        m_GetDayRq(2, l_sbSQL, True)

                    Case "4-3"
                        m_GetDayRq(3, l_sbSQL, True)
                    Case "5-3"
                        m_GetDayRq(3, l_sbSQL, True)
                    Case "6-3"
                        m_GetDayRq(3, l_sbSQL, True)
                    Case "7-3"
                        m_GetDayRq(3, l_sbSQL, True)

                    Case "5-4"
                        m_GetDayRq(4, l_sbSQL, True)
                    Case "6-4"
                        m_GetDayRq(4, l_sbSQL, True)
                    Case "7-4"
                        m_GetDayRq(4, l_sbSQL, True)

                    Case "6-5"
                        m_GetDayRq(5, l_sbSQL, True)
                    Case "7-5"
                        m_GetDayRq(5, l_sbSQL, True)

                    Case "7-6"
                        m_GetDayRq(6, l_sbSQL, True)

                    ' Here the index equals the weekday, so this is the first cell after the day
                    ' cells: week 1.
                    Case "1-1"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "2-2"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "3-3"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "4-4"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "5-5"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "6-6"
                        AppendWeekFilter(1, l_sbSQL)
                    Case "7-7"
                        AppendWeekFilter(1, l_sbSQL)

                    ' Here the index is weekday + 1, which selects week 2.
                    Case "1-2"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "2-3"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "3-4"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "4-5"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "5-6"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "6-7"
                        AppendWeekFilter(2, l_sbSQL)
                    Case "7-8"
                        AppendWeekFilter(2, l_sbSQL)

                    ' Here the index is weekday + 2, which selects week 3, the last cell of the
                    ' summary.
                    Case "1-3"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "2-4"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "3-5"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "4-6"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "5-7"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "6-8"
                        AppendWeekFilter(3, l_sbSQL)
                    Case "7-9"
                        AppendWeekFilter(3, l_sbSQL)

                    Case Else
                        RaiseComException(ERROR2)

                End Select

                ' The newest status comes first. The key's filter has already been appended, so
                ' the ORDER BY stays last in the statement.
                l_sbSQL.Append(" ORDER BY WMSTATUS_S_TFI.STATUS_DATE DESC")

                cmd.CommandText = l_sbSQL.ToString()
                l_sbSQL.Remove(0, l_sbSQL.Length)

                l_rs = cmd.Execute()

                l_sbResult.Append("<hstsignusr>")

                While Not l_rs.EOF()

                    l_sbResult.Append("<row>")
                    ' DbDataBinding writes the fields of the current record into the result. Each
                    ' record is wrapped in its own row element.
                    DbDataBinding(l_sbResult, l_rs, False, False)
                    l_sbResult.Append("</row>")
                    l_rs.MoveNext()
                End While
                l_sbResult.Append("</hstsignusr>")

                l_rs.Close()
                l_rs = Nothing

            End If

            ' The command is dropped before the connection is closed. The connection is closed
            ' only after every recordset in the branch has been closed.
            cmd = Nothing
            cn.Close()
            cn = Nothing

            ImplHstSignByUsr = l_sbResult.ToString()

        Catch e As Exception
            ' FreeDbContext receives whatever recordset, command and connection exist at the
            ' moment of the failure.
            FreeDbContext(l_rs, cmd, cn, 0)
            ' WriteStackTrace is shared state. Only the first failure after it is cleared carries
            ' the stack trace, placed in a markup comment. Later failures report just the message,
            ' with the same [26019] prefix.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26019]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26019]" & e.Message)
            End If

        Finally

            l_sbSQL = Nothing

        End Try

    End Function

End Class
