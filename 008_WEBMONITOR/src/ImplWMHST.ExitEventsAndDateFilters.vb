Imports System
Imports System.Text

Partial Public Class ImplWMHST
    Inherits BASE

#Region "Méthodes privées liées aux événements"

    ''' <summary>
    ''' Retourne les derniers événements utilisateurs
    ''' </summary>
    ''' <param name="p_strNUMREQINT">ID interne unique de la transaction</param>
    ''' <param name="p_oCmd">Objet Command ADO</param>
    Private Function m_GetEventExitPostTrf(ByVal p_strNUMREQINT As String, ByRef p_oCmd As ADODB.Command) As String

        Dim m_strSQL As StringBuilder = New StringBuilder("", 1024)
        Dim m_rs As ADODB.Recordset = Nothing
        Dim m_strOUT As StringBuilder = New StringBuilder("", 4096)
        m_GetEventExitPostTrf = ""

        Try

            m_strSQL.Append("SELECT EVENT.* FROM EVENT,HST_TRF WHERE HST_TRF.NUMREQINT = EVENT.IDINT AND NOMMODULE = 'P5CCOM'")
            m_strSQL.Append(" AND HST_TRF.NUMREQINT = '")
            ' Single quotes are doubled so the transfer ID cannot end the SQL string literal
            ' early.
            m_strSQL.Append(Replace(p_strNUMREQINT, "'", "''"))
            m_strSQL.Append("'")
            m_strSQL.Append(" ORDER BY EVENT.DATETIME_EVT DESC")
            p_oCmd.CommandText = m_strSQL.ToString()
            m_strSQL.Remove(0, m_strSQL.Length)

            m_rs = p_oCmd.Execute()
            m_strOUT.Append("<exit>")
            Do While Not m_rs.EOF
                m_strOUT.Append("<row>")
                MyBase.DbDataBinding(m_strOUT, m_rs, True, False)
                m_strOUT.Append("</row>")
                m_rs.MoveNext()
            Loop
            m_strOUT.Append("</exit>")

            'Fermeture et libération de l'objet Recordset d'ADO
            m_rs.Close()
            m_rs = Nothing

            m_GetEventExitPostTrf = m_strOUT.ToString()

        Catch e As Exception
            ' The recordset is released here because the normal close is skipped when an error is
            ' thrown.
            FreeDbContext(m_rs, Nothing, Nothing, 0)

            ' Only the first error, while WriteStackTrace is still false, carries the stack trace,
            ' inside an XML comment; later errors send the message alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26004]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26004]" & e.Message)
            End If
        Finally
            m_strSQL = Nothing
        End Try
    End Function

#End Region

#Region "Méthodes privées de renvoi de dates"

    ''' <summary>Renvoie la condition d'une requête SQL ne renvoyant qu'un jour donné</summary>
    ''' <param name="p_iNbDay">Nombre de jours à retrancher à la date système</param>
    ''' <param name="p_strSQL">Chaîne à laquelle accumuler le résultat (construction physique de WHERE avec AND)</param>
    ''' <param name="p_bDayOnly">A TRUE, on ne renvoie que la condition correspondant à p_iNbDay ; sinon, on inclut toutes les dates postérieures</param>
    Private Sub m_GetDayRq(ByVal p_iNbDay As Integer, ByRef p_strSQL As System.Text.StringBuilder, Optional ByVal p_bDayOnly As Boolean = True)

        Dim m_strCond As String

        ' When false, the condition also keeps every later date up to today.
        If p_bDayOnly Then
            m_strCond = "="
        Else
            m_strCond = ">="
        End If

        ' Any database type other than Oracle gets SQL Server syntax.
        If (Dsn_FiType = DbMsType.ORACLE) Then
            p_strSQL.Append(" AND trunc(WMSTATUS_S_TFI.STATUS_DATE) ")
            p_strSQL.Append(m_strCond)
            p_strSQL.Append(" trunc(SYSDATE) - ")
        Else
            ' Casting the date to float and flooring it drops the time of day, so only whole days
            ' are compared.
            p_strSQL.Append(" AND CAST(FLOOR(CAST(WMSTATUS_S_TFI.STATUS_DATE AS float)) AS datetime) ")
            p_strSQL.Append(m_strCond)
            p_strSQL.Append(" CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
        End If

        ' The day count is subtracted from today, e.g. 2 gives the day before yesterday.
        p_strSQL.Append(p_iNbDay)

    End Sub

    ''' <summary>
    ''' Renvoie la condition d'une requête SQL ne renvoyant que la semaine du p_iNbWeek
    ''' </summary>
    ''' <param name="p_iNbWeek">Nombre de semaine à retrancher à la semaine actuelle (ex : 0 renverra la semaine en cours, 1 la semaine précédente)</param>
    ''' <param name="p_strSQL">Chaîne à laquelle accumuler le résultat (construction physique de WHERE avec AND)</param>
    Private Sub AppendWeekFilter(ByVal p_iNbWeek As Integer, ByRef p_strSQL As System.Text.StringBuilder)

        If (Dsn_FiType = DbMsType.ORACLE) Then

            ' The date N*7 days back supplies both the year and the ISO week, e.g. 1 means last
            ' week.
            p_strSQL.Append(" AND to_number(to_char(WMSTATUS_S_TFI.STATUS_DATE,'IYYY')) = to_number(to_char(SYSDATE - 7*")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",'IYYY')) AND to_number(to_char(WMSTATUS_S_TFI.STATUS_DATE,'IW')) = to_number(to_char(SYSDATE - 7*")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",'IW'))")

        Else

            p_strSQL.Append(" AND year(dateadd(dd, 3 - (datepart(dw, WMSTATUS_S_TFI.STATUS_DATE) + @@DATEFIRST - 2) % 7, WMSTATUS_S_TFI.STATUS_DATE)) = year(dateadd(dd, 3 - (datepart(dw, dateadd(wk,-")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",getdate())) + @@DATEFIRST - 2) % 7, dateadd(wk,-")
            p_strSQL.Append(p_iNbWeek)
            ' This depends on a dbo.ISOweek function existing in the SQL Server database.
            p_strSQL.Append(",getdate()))) AND  dbo.ISOweek(WMSTATUS_S_TFI.STATUS_DATE) = dbo.ISOweek(dateadd(wk,-")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",getdate())) ")

        End If

    End Sub


#End Region


End Class
