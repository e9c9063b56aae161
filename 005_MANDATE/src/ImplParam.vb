Imports System.Text
Imports System.Web

Imports System.Collections.Specialized

Imports ADODB

''' <summary>
''' ImplPARAM holds the handlers behind one entity's mandate parameter screens: ICS cycle rules,
''' import options and reject mode, base URLs, RUM composition, PDF pre-processing options and
''' electronic signature settings. Every public method follows the same sequence. It opens an ADODB
''' connection on Dsn_Fi and checks MASTERMDTE access for Entity_Name. It then builds SQL text by
''' concatenation, executes it, and returns either an XML fragment or nothing. Failures go through
''' FreeDbContext and RaiseComException, each tagged with its own numeric code from 30000 to 30032.
''' </summary>
Public Class ImplPARAM
    Inherits BASE

    ''' <summary>
    ''' Platform-invoke declaration of the Win32 GetThreadLocale function, which returns the locale
    ''' identifier of the calling thread. Auto lets the runtime pick the character set for the call.
    ''' </summary>
    Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Integer

#Region "Cycle Génération"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de lister les cycles disponibles 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplListCycle(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns one page of the entity's MDTECYCLEVIE rows as XML. The pagination header from
        ' GetPagination comes first, then a <lstcycle> element with one <row> per record holding
        ' <id>, <lab>, <activzone> and <signzone>. The count query and the data query carry the
        ' same VPNAME filter, so the page count from one agrees with the rows returned by the
        ' other.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Dim l_strFullXml As New StringBuilder("", 4096)
        Dim l_strCondition As New StringBuilder("", 1024)

        ImplListCycle = ""

        Try

            ' The command is prepared first. The connection gets a client-side cursor, is opened
            ' on Dsn_Fi, is passed through InitConnection, and only then is attached to the
            ' command. From that point every Execute on l_oCmd, including the access check and the
            ' pagination count, runs on this connection.
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            ' Access guard. A caller without MASTERMDTE rights on Entity_Name gets
            ' IDS_MDTEMASTER_ACCESS_ERROR before any cycle data is read. The check runs through
            ' l_oCmd, so it has to follow the ActiveConnection assignment above.
            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' The count uses the same LEFT OUTER JOIN as the data query. A cycle row whose IDICS
            ' is null or has no match in ICS is still counted, just as it still appears in the
            ' list.
            l_strCondition.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTECYCLEVIE LEFT OUTER JOIN ICS ON MDTECYCLEVIE.IDICS = ICS.IDICS")
            'condition du nombre total d'éléments
            l_strCondition.Append(" WHERE MDTECYCLEVIE.VPNAME = '")
            l_strCondition.Append(Entity_Name)
            l_strCondition.Append("'")


            ' LABEL is COUNTRY, KEYCTRL, CODE and IDCREAN joined end to end. The ODBC {fn concat}
            ' escape takes exactly two arguments, so three nested calls are needed for four
            ' columns. The inner select is aliased MDTTAB so the outer ORDER BY can sort on the
            ' computed LABEL and LimitSql can wrap the whole statement.
            l_strSQL.Append(" SELECT MDTTAB.IDICS,MDTTAB.LABEL,MDTTAB.ACTIV_ZONE,MDTTAB.SIGN_ZONE FROM (SELECT MDTECYCLEVIE.IDICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS LABEL, MDTECYCLEVIE.ACTIV_ZONE, MDTECYCLEVIE.SIGN_ZONE FROM MDTECYCLEVIE LEFT OUTER JOIN ICS ON MDTECYCLEVIE.IDICS = ICS.IDICS")
            l_strSQL.Append(" WHERE MDTECYCLEVIE.VPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("') MDTTAB")

            l_strSQL.Append(" ORDER BY MDTTAB.LABEL ASC ")

            'calcule la pagination
            l_strFullXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCondition.ToString, l_oCmd, ""))

            ' LimitSql rewrites the ordered statement so it returns only the requested page, with
            ' Dsn_FiType choosing the database dialect. Page size and current page are the raw
            ' strings this method received, the same ones already given to GetPagination.
            l_oCmd.CommandText = LimitSql(l_strSQL.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            ' The builder is emptied once its text has been copied into CommandText; the row loop
            ' below does not reuse it.
            l_strSQL.Remove(0, l_strSQL.Length)

            l_strFullXml.Append("<lstcycle>")

            l_rs = l_oCmd.Execute()

            ' An empty page skips the loop but still closes the list, so the caller always
            ' receives <lstcycle></lstcycle> after the pagination block.
            If l_rs.EOF = False Then
                While l_rs.EOF = False


                    l_strFullXml.Append("<row>")


                    l_strFullXml.Append("<id>")
                    ' Recordset values are appended as they are, without CDATA. A DBNull, such as
                    ' the LABEL of a row with no ICS, converts to empty text, which gives an empty
                    ' <lab> element.
                    l_strFullXml.Append(l_rs("IDICS").Value)
                    l_strFullXml.Append("</id>")

                    l_strFullXml.Append("<lab>")
                    l_strFullXml.Append(l_rs("LABEL").Value)
                    l_strFullXml.Append("</lab>")

                    l_strFullXml.Append("<activzone>")
                    l_strFullXml.Append(l_rs("ACTIV_ZONE").Value)
                    l_strFullXml.Append("</activzone>")

                    l_strFullXml.Append("<signzone>")
                    l_strFullXml.Append(l_rs("SIGN_ZONE").Value)
                    l_strFullXml.Append("</signzone>")

                    l_strFullXml.Append("</row>")

                    l_rs.MoveNext()
                End While
            End If

            ' On success the recordset, command and connection are released here. If anything
            ' above throws, the catch hands the same objects to FreeDbContext instead.
            l_rs.Close()
            l_rs = Nothing


            l_strFullXml.Append("</lstcycle>")

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplListCycle = l_strFullXml.ToString


        Catch e As System.Exception

            ' FreeDbContext gets every object that may still be open. The trailing 0 tells it no
            ' transaction was started by this method.
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            ' WriteStackTrace works as a one-shot switch. The first error raised through this
            ' object while it is False carries the .NET stack trace inside an XML comment after
            ' the [30000] code, and sets the flag. Every later raise adds only the message.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30000]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30000]" & e.Message)
            End If

        Finally
            ' Both builders are dropped on the success and failure paths alike.
            l_strSQL = Nothing
            l_strCondition = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts one MDTECYCLEVIE row for Entity_Name from the request. The value list must line up
    ''' with the 21 columns named at the INSERT. Each fragment below ends with a comma so that the
    ''' closing VPNAME and VUNAME literals complete the list. Example: with ICS "7" and neither zone
    ''' key present, the values read 7, then 0 and eight nulls twice, then the entity name and the
    ''' user name.
    ''' </summary>
    Public Sub ImplCreaCycle(ByRef p_oValues As RequestData)

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 4096)

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("INSERT INTO MDTECYCLEVIE (IDICS,ACTIV_ZONE,ACTIV_SCHEMA,ACTIV_SRC,ACTIV_MODE,ACTIV_TYPE,ACTIV_NAME_DEB,ACTIV_ACC_DEB,ACTIV_BANK_DEB,ACTIV_ID_CNT,SIGN_ZONE,SIGN_SCHEMA,SIGN_SRC,SIGN_MODE,SIGN_TYPE,SIGN_NAME_DEB,SIGN_ACC_DEB,SIGN_BANK_DEB,SIGN_ID_CNT,VPNAME,VUNAME) values (")
            ' A missing ICS key stores IDICS as NULL, the entity-wide row that ImplViewCycle
            ' reports with <all/>. A present value goes through CLng, so it reaches the SQL only
            ' as a number. Non-numeric text raises a conversion error, reported as [30001];
            ' fractional text is rounded rather than rejected.
            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
                l_strSql.Append(",")
            End If

            ' ACTIV_ZONE switches the activation block by presence alone; its value is never read.
            ' When it is absent, ACTIV_ZONE becomes 0 and the eight ACTIV_* detail columns become
            ' NULL, whatever detail keys the request carries. When present, the zone is 1 and each
            ' detail key is written if present, NULL otherwise. Example: ACTIV_SCHEMA "2" with
            ' ACTIV_SRC missing gives "1,2,null,".
            If p_oValues.Item("ACTIV_ZONE") Is Nothing Then
                l_strSql.Append("0,null,null,null,null,null,null,null,null,")
            Else
                l_strSql.Append("1,")
                If p_oValues.Item("ACTIV_SCHEMA") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_SCHEMA").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_SRC") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_SRC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_MODE") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_MODE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_TYPE") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_TYPE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_NAME_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_NAME_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_ACC_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_ACC_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_BANK_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_BANK_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_ID_CNT") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_ID_CNT").ToString()))
                    l_strSql.Append(",")
                End If
            End If


            ' The signature block follows the same rule as the activation block. Absence of
            ' SIGN_ZONE writes 0 plus eight NULLs for SIGN_SCHEMA through SIGN_ID_CNT, which keeps
            ' the value count at nine for this block in both branches.
            If p_oValues.Item("SIGN_ZONE") Is Nothing Then
                l_strSql.Append("0,null,null,null,null,null,null,null,null,")
            Else
                l_strSql.Append("1,")
                If p_oValues.Item("SIGN_SCHEMA") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_SCHEMA").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_SRC") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_SRC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_MODE") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_MODE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_TYPE") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_TYPE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_NAME_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_NAME_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_ACC_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_ACC_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_BANK_DEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_BANK_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_ID_CNT") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_ID_CNT").ToString()))
                    l_strSql.Append(",")
                End If
            End If


            ' VPNAME and VUNAME close the value list opened at the INSERT: the row belongs to the
            ' current entity and records the current user as its author.
            l_strSql.Append("'")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("','")
            l_strSql.Append(User_Name)
            l_strSql.Append("')")

            l_oCmd.CommandText = l_strSql.ToString()
            ' adExecuteNoRecords tells ADO the statement returns no rowset, so no recordset object
            ' is built for the INSERT.
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            Return

        Catch e As System.Exception

            ' No recordset was opened in this method, so a Nothing recordset is passed to
            ' FreeDbContext along with the command and connection.
            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30001]" & e.Message)
            End If

        Finally
            l_strSql = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites every zone column of one MDTECYCLEVIE row of the entity, chosen by ICS. It returns
    ''' True until the UPDATE has executed and the connection has closed, then False. VUNAME is
    ''' always set to the current user. The zone switches behave exactly as in ImplCreaCycle, so any
    ''' detail key missing from the request is cleared in the table.
    ''' </summary>
    Public Function ImplModCycle(ByRef p_oValues As RequestData) As Boolean
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        ImplModCycle = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' VUNAME opens the SET list so that every later fragment can end in a comma. The one
            ' exception is the last signature column, which must not end in a comma because the
            ' WHERE clause follows directly.
            l_strSql.Append("UPDATE MDTECYCLEVIE SET ")
            l_strSql.Append("VUNAME='")
            l_strSql.Append(User_Name)
            l_strSql.Append("',")

            ' When ACTIV_ZONE is absent, the zone flag is set to 0 and all eight activation
            ' details are set to NULL. Switching a zone off therefore also erases its previous
            ' settings rather than leaving stale values.
            If p_oValues.Item("ACTIV_ZONE") Is Nothing Then
                l_strSql.Append("ACTIV_ZONE=0,ACTIV_SCHEMA=null,ACTIV_SRC=null,ACTIV_MODE=null,ACTIV_TYPE=null,ACTIV_NAME_DEB=null,ACTIV_ACC_DEB=null,ACTIV_BANK_DEB=null,ACTIV_ID_CNT=null,")
            Else
                l_strSql.Append("ACTIV_ZONE=1,")
                If p_oValues.Item("ACTIV_SCHEMA") Is Nothing Then
                    l_strSql.Append("ACTIV_SCHEMA=null,")
                Else
                    l_strSql.Append("ACTIV_SCHEMA=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_SCHEMA").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_SRC") Is Nothing Then
                    l_strSql.Append("ACTIV_SRC=null,")
                Else
                    l_strSql.Append("ACTIV_SRC=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_SRC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_MODE") Is Nothing Then
                    l_strSql.Append("ACTIV_MODE=null,")
                Else
                    l_strSql.Append("ACTIV_MODE=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_MODE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_TYPE") Is Nothing Then
                    l_strSql.Append("ACTIV_TYPE=null,")
                Else
                    l_strSql.Append("ACTIV_TYPE=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_TYPE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_NAME_DEB") Is Nothing Then
                    l_strSql.Append("ACTIV_NAME_DEB=null,")
                Else
                    l_strSql.Append("ACTIV_NAME_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_NAME_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_ACC_DEB") Is Nothing Then
                    l_strSql.Append("ACTIV_ACC_DEB=null,")
                Else
                    l_strSql.Append("ACTIV_ACC_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_ACC_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_BANK_DEB") Is Nothing Then
                    l_strSql.Append("ACTIV_BANK_DEB=null,")
                Else
                    l_strSql.Append("ACTIV_BANK_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_BANK_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("ACTIV_ID_CNT") Is Nothing Then
                    l_strSql.Append("ACTIV_ID_CNT=null,")
                Else
                    l_strSql.Append("ACTIV_ID_CNT=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIV_ID_CNT").ToString()))
                    l_strSql.Append(",")
                End If

            End If

            ' The signature block is last in the SET list. Both of its branches end without a
            ' trailing comma (SIGN_ID_CNT=null or SIGN_ID_CNT=<n>), so the WHERE clause can be
            ' appended directly.
            If p_oValues.Item("SIGN_ZONE") Is Nothing Then
                l_strSql.Append("SIGN_ZONE=0,SIGN_SCHEMA=null,SIGN_SRC=null,SIGN_MODE=null,SIGN_TYPE=null,SIGN_NAME_DEB=null,SIGN_ACC_DEB=null,SIGN_BANK_DEB=null,SIGN_ID_CNT=null")
            Else
                l_strSql.Append("SIGN_ZONE=1,")
                If p_oValues.Item("SIGN_SCHEMA") Is Nothing Then
                    l_strSql.Append("SIGN_SCHEMA=null,")
                Else
                    l_strSql.Append("SIGN_SCHEMA=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_SCHEMA").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_SRC") Is Nothing Then
                    l_strSql.Append("SIGN_SRC=null,")
                Else
                    l_strSql.Append("SIGN_SRC=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_SRC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_MODE") Is Nothing Then
                    l_strSql.Append("SIGN_MODE=null,")
                Else
                    l_strSql.Append("SIGN_MODE=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_MODE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_TYPE") Is Nothing Then
                    l_strSql.Append("SIGN_TYPE=null,")
                Else
                    l_strSql.Append("SIGN_TYPE=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_TYPE").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_NAME_DEB") Is Nothing Then
                    l_strSql.Append("SIGN_NAME_DEB=null,")
                Else
                    l_strSql.Append("SIGN_NAME_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_NAME_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_ACC_DEB") Is Nothing Then
                    l_strSql.Append("SIGN_ACC_DEB=null,")
                Else
                    l_strSql.Append("SIGN_ACC_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_ACC_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_BANK_DEB") Is Nothing Then
                    l_strSql.Append("SIGN_BANK_DEB=null,")
                Else
                    l_strSql.Append("SIGN_BANK_DEB=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_BANK_DEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("SIGN_ID_CNT") Is Nothing Then
                    l_strSql.Append("SIGN_ID_CNT=null")
                Else
                    l_strSql.Append("SIGN_ID_CNT=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGN_ID_CNT").ToString()))
                End If
            End If

            l_strSql.Append(" WHERE MDTECYCLEVIE.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            ' ICS picks the row. A missing key targets the entity-wide row through IS NULL,
            ' because a comparison with NULL never matches in SQL. A key that matches no row
            ' updates nothing and raises no error.
            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append(" AND MDTECYCLEVIE.IDICS IS NULL")
            Else
                l_strSql.Append(" AND MDTECYCLEVIE.IDICS = ")
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
            End If


            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ' False is set only after the statement ran and the connection closed.
            ImplModCycle = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30002]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30002]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Function

    ''' PURPOSE: Delete Cycle tuple from MDTECYCLEVIE where identifier is param.
    ''' 
    ''' 
    ''' ------------------------------------------------------------------------------------------------------------------------------
    ''' <param name="p_oValues">Identifier list with next  Delimiter</param>
    ''' <returns>boolean</returns>
    ''' ------------------------------------------------------------------------------------------------------------------------------

    Public Function ImplDelCycle(ByRef p_oValues As RequestData) As Boolean

        ' Deletes cycle rows of the entity in one of three modes. The first mode removes only the
        ' row with no ICS. The second ("ALL") issues one DELETE driven by a subquery over the
        ' entity's rows. The third walks an explicit id list and deletes in batches. The second
        ' and third modes run inside a transaction opened after goAsyncMode has prepared the list.
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_strFromClause As New StringBuilder("", 512)

        Dim l_strspRef_DelimBeg As String = ""
        Dim l_strspRef_DelimIns As String = ""

        Dim l_strSpRefAllMode As String = ""
        Dim l_strSpRefRaised As String = ""

        Dim l_strAggregate As New StringBuilder("", 2048)
        Dim l_strSplitArray() As String = Nothing

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Dim i, eg As Integer
        Dim l_iTransLevel As Integer = 0

        Dim l_bolAllFromList As Boolean = False


        ImplDelCycle = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Despite its name, l_strFromClause is an AND condition on VPNAME. It is appended to
            ' every DELETE below, so an id can only remove a row that belongs to this entity.
            l_strFromClause.Append(" AND MDTECYCLEVIE.VPNAME = '")
            l_strFromClause.Append(Entity_Name)
            l_strFromClause.Append("' ")


            ' First mode: ALL equal to "1" and NB_REF exactly equal to the literal µREF_=. Only
            ' the entity's null-IDICS row is deleted, with one statement and no transaction. Both
            ' keys are tested for Nothing first because ToString on a missing item would throw.
            If Not (p_oValues.Item("ALL") Is Nothing) AndAlso Not (p_oValues.Item("NB_REF") Is Nothing) AndAlso String.Compare(p_oValues.Item("ALL").ToString(), "1") = 0 AndAlso String.Compare(p_oValues.Item("NB_REF").ToString(), "µREF_=") = 0 Then
                l_bolAllFromList = True
            End If

            If l_bolAllFromList Then

                l_strSql.Append("DELETE FROM MDTECYCLEVIE WHERE MDTECYCLEVIE.IDICS IS NULL ")
                l_strSql.Append(l_strFromClause.ToString())
                l_oCmd.CommandText = l_strSql.ToString()
                l_strSql.Remove(0, l_strSql.Length)

                l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            Else
                ' In the other modes the four NB_REF* keys are copied into strings. A missing key
                ' leaves the empty-string default, which goAsyncMode then receives.
                If Not (p_oValues.Item("NB_REF") Is Nothing) Then
                    l_strspRef_DelimBeg = p_oValues.Item("NB_REF").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RMV") Is Nothing) Then
                    l_strspRef_DelimIns = p_oValues.Item("NB_REF_RMV").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_ALL") Is Nothing) Then
                    l_strSpRefAllMode = p_oValues.Item("NB_REF_ALL").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RQ") Is Nothing) Then
                    ' NB_REF_RQ arrives Base64-encoded and is decoded with Base64ToTxt before the
                    ' emptiness test below.
                    l_strSpRefRaised = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
                End If
                ' When the decoded text is non-empty, it is replaced by a fixed query selecting
                ' every IDICS of this entity. The decoded content therefore only decides whether
                ' the ALL branch below deletes anything. An absent or empty NB_REF_RQ leaves the
                ' subquery empty.
                If Not String.IsNullOrEmpty(l_strSpRefRaised) Then
                    l_strSpRefRaised = "SELECT IDICS FROM MDTECYCLEVIE WHERE VPNAME = '" & Entity_Name & "'"
                End If

                ' goAsyncMode receives the mode, the subquery, both delimiter strings, the table
                ' and its key column. It also gets l_strAggregate and l_strSplitArray, and
                ' whatever it leaves in those two is what the delete branches below consume.
                goAsyncMode(l_strSpRefAllMode, l_strSpRefRaised, l_strspRef_DelimIns, l_strspRef_DelimBeg, l_strAggregate, l_strSplitArray, l_oCmd, "MDTECYCLEVIE", "MDTECYCLEVIE.IDICS", "", False)

                ' BeginTrans returns the nesting level, which the catch passes on to
                ' FreeDbContext; until this line the level is 0. Every DELETE issued below belongs
                ' to this one transaction and is committed together.
                l_iTransLevel = l_oCnx.BeginTrans()

                ' ALL mode runs a single DELETE for every id the subquery returns, minus any ids
                ' listed in l_strAggregate through NOT IN. A NULL IDICS never satisfies IN, so the
                ' entity-wide row survives this mode. With an empty subquery nothing is deleted
                ' and an empty transaction is committed.
                If String.Compare(l_strSpRefAllMode, "ALL") = 0 Then

                    If Not String.IsNullOrEmpty(l_strSpRefRaised) Then

                        l_strSql.Append("DELETE FROM MDTECYCLEVIE ")
                        l_strSql.Append(" WHERE MDTECYCLEVIE.IDICS in (")
                        l_strSql.Append(l_strSpRefRaised)
                        l_strSql.Append(") ")
                        l_strSql.Append(l_strFromClause.ToString())

                        ' StringBuilder.Length is an Integer used as the condition, so any
                        ' non-zero length adds the exclusion list.
                        If l_strAggregate.Length Then
                            l_strSql.Append(" and MDTECYCLEVIE.IDICS not in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(")")
                        End If
                        l_oCmd.CommandText = l_strSql.ToString()
                        l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    ' Explicit-list mode. Elements from index 1 onward are read as text of the
                    ' form name=id, and element 0 is skipped. Everything after the first '=' goes
                    ' through CLng. Example: "REF=42" has '=' at 3, so Substring(4, 6 - 1 - 3)
                    ' gives "42".
                    For i = 1 To l_strSplitArray.GetLength(0) - 1
                        eg = l_strSplitArray(i).IndexOf("="c)
                        If l_strAggregate.Length = 0 Then
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        Else
                            l_strAggregate.Append(",")
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        End If
                        ' Ids accumulate as a comma-separated list. A DELETE with that IN list is
                        ' sent when the text passes 2500 characters or when the last element has
                        ' been added, and the list is then emptied. Example: a three-element array
                        ' contributes elements 1 and 2, flushed once at i = 2. An array of one
                        ' element or fewer runs no iteration and deletes nothing.
                        If l_strAggregate.Length > 2500 Or i = l_strSplitArray.GetLength(0) - 1 Then

                            l_strSql.Append("DELETE FROM MDTECYCLEVIE ")
                            l_strSql.Append(" WHERE MDTECYCLEVIE.IDICS in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(") ")
                            l_strSql.Append(l_strFromClause.ToString())
                            l_oCmd.CommandText = l_strSql.ToString()
                            l_strSql.Remove(0, l_strSql.Length)

                            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            l_strAggregate.Remove(0, l_strAggregate.Length)

                        End If
                    Next
                End If

                ' All batches commit together here. A failure in any batch skips this line and
                ' reaches the catch with l_iTransLevel set.
                l_oCnx.CommitTrans()

            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ' False is reported only after every chosen mode finished and the connection closed.
            ImplDelCycle = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            ' Unlike the single-statement methods, this passes l_iTransLevel, which is non-zero
            ' once BeginTrans has run, so FreeDbContext can see that a transaction was open when
            ' the error occurred.
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30003]" & e.Message)
            End If

        Finally
            l_strFromClause = Nothing
            l_strSql = Nothing
            l_strAggregate = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the XML behind the cycle add/edit form. Paging values are echoed first. For ADD it
    ''' then appends the &lt;all/&gt; flag and echoes all request values. For MOD it appends the
    ''' stored row read by m_ViewCycleMod. &lt;cmd&gt; comes last. Any other p_strCmd returns only
    ''' the paging tags.
    ''' </summary>
    Public Function ImplViewCycle(ByVal p_strCmd As String, ByVal p_strIdIcs As String, ByRef p_oValues As RequestData) As String

        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        ImplViewCycle = ""

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' A missing or empty CREAN is set to the trimmed entity name. The write goes into the
            ' caller's RequestData, so the ADD echo below outputs it and the caller sees the
            ' change too.
            If p_oValues.Item("CREAN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CREAN").ToString()) Then
                p_oValues.Item("CREAN") = Entity_Name.Trim()
            End If

            ' PG_CUR and PG_NB are copied back so the form can return the user to the list page it
            ' came from.
            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                l_strXml.Append("<pgcur>")
                l_strXml.Append(p_oValues.Item("PG_CUR"))
                l_strXml.Append("</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                l_strXml.Append("<pgnb>")
                l_strXml.Append(p_oValues.Item("PG_NB"))
                l_strXml.Append("</pgnb>")
            End If

            If String.Compare(p_strCmd, "ADD") = 0 Then

                ' Counts the entity's null-IDICS rows. A non-zero count adds <all/>, telling the
                ' form that the entity-wide row already exists.
                l_oCmd.CommandText = "SELECT COUNT(*) FROM MDTECYCLEVIE WHERE IDICS IS NULL AND VPNAME = '" & Entity_Name & "'"
                ' Fields(0) is the COUNT(*) value. The recordset from this Execute is used only
                ' for that field and is not kept.
                If CInt(l_oCmd.Execute().Fields(0).Value) <> 0 Then
                    l_strXml.Append("<all/>")
                End If

                m_ViewCycleAdd(l_strXml, p_oValues)

                l_strXml.Append("<cmd>ADD</cmd>")

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then

                m_ViewCycleMod(l_strXml, p_strIdIcs, l_oCmd)
                l_strXml.Append("<cmd>MOD</cmd>")
            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplViewCycle = l_strXml.ToString()

        Catch ex As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30004]" & ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Echoes every request key as an element whose text is the trimmed value inside CDATA; key ICS
    ''' with value " 12 " gives &lt;ICS&gt;&lt;![CDATA[12]]&gt;&lt;/ICS&gt;. XmlConvert.EncodeName
    ''' turns keys that are not valid XML names into legal element names. Any "]]&gt;" inside a
    ''' value is split across two CDATA sections so it cannot end the section early. A Nothing value
    ''' leaves an empty CDATA.
    ''' </summary>
    Private Sub m_ViewCycleAdd(ByRef p_strXml As StringBuilder, ByRef p_oValues As RequestData)

        Dim EnumKeys As IEnumerator

        Try
            EnumKeys = p_oValues.Keys.GetEnumerator
            While (EnumKeys.MoveNext)
                p_strXml.Append("<")
                p_strXml.Append(System.Xml.XmlConvert.EncodeName(EnumKeys.Current.ToString))
                p_strXml.Append("><![CDATA[")
                If Not (p_oValues.Item(EnumKeys.Current.ToString)) Is Nothing Then
                    p_strXml.Append(p_oValues.Item(EnumKeys.Current.ToString).ToString.Trim.Replace("]]>", "]]]]><![CDATA[>"))
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(System.Xml.XmlConvert.EncodeName(EnumKeys.Current.ToString))
                p_strXml.Append(">")
            End While

        Catch ex As System.Exception
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30005]" & ex.Message)
            End If
        Finally
            EnumKeys = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads one stored cycle row into the XML with DbDataBinding. IDICS is aliased ICS and the
    ''' label ICS_LABEL, matching the ICS key the create and modify methods read. An empty
    ''' p_strIdIcs selects the entity-wide row and adds &lt;all/&gt;. When no row matches, nothing
    ''' but that flag is added. The caller's command is reused, so it must already be bound to an
    ''' open connection.
    ''' </summary>
    Private Sub m_ViewCycleMod(ByRef p_strXml As StringBuilder, ByVal p_strIdIcs As String, ByRef p_oCmd As ADODB.Command)

        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Try
            l_strSql.Append("SELECT MDTECYCLEVIE.IDICS AS ICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL,ACTIV_ZONE,ACTIV_SCHEMA,ACTIV_SRC,ACTIV_MODE,ACTIV_TYPE,ACTIV_NAME_DEB,ACTIV_ACC_DEB,ACTIV_BANK_DEB,ACTIV_ID_CNT,SIGN_ZONE,SIGN_SCHEMA,SIGN_SRC,SIGN_MODE,SIGN_TYPE,SIGN_NAME_DEB,SIGN_ACC_DEB,SIGN_BANK_DEB,SIGN_ID_CNT")
            l_strSql.Append(" FROM MDTECYCLEVIE LEFT OUTER JOIN ICS ON MDTECYCLEVIE.IDICS = ICS.IDICS")
            l_strSql.Append(" WHERE ")
            If String.IsNullOrEmpty(p_strIdIcs) Then
                l_strSql.Append(" MDTECYCLEVIE.IDICS IS NULL ")
                p_strXml.Append("<all/>")
            Else
                l_strSql.Append(" MDTECYCLEVIE.IDICS = ")
                l_strSql.Append(p_strIdIcs)
            End If


            l_strSql.Append(" AND MDTECYCLEVIE.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            p_oCmd.CommandText = l_strSql.ToString
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            If l_rs.EOF = False Then
                DbDataBinding(p_strXml, l_rs, False, False)
            End If

            l_rs.Close()
            l_rs = Nothing
            Return


        Catch e As System.Exception

            ' Only the recordset is owned here. The command and connection belong to the caller,
            ' so Nothing is passed for them and the caller's own catch cleans them up.
            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30006]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30006]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Sub

#End Region

#Region "OPTION Import"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de lister les options d'import
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplListOptImp(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns the entity's import reject mode followed by one page of MDTEOPTIMP rows. The
        ' page appears as <lstoptimp> with one <row> per record, each filled by DbDataBinding. The
        ' inner select also reads DBCREACODE, but the outer select keeps only seven columns, so
        ' DBCREACODE does not reach the XML.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Dim l_strFullXml As New StringBuilder("", 4096)
        Dim l_strCondition As New StringBuilder("", 1024)

        ImplListOptImp = ""

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSQL.Append("SELECT IMPMODE FROM MDTEMODEIMP WHERE VPNAME='")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("'")

            l_oCmd.CommandText = l_strSQL.ToString()
            l_strSQL.Remove(0, l_strSQL.Length)
            l_rs = l_oCmd.Execute()

            ' <modrej> carries the entity's saved IMPMODE, written by ImplSaveModRejOptImp. With
            ' no MDTEMODEIMP row for the entity it reports 0.
            l_strFullXml.Append("<modrej>")
            If l_rs.EOF = False Then
                l_strFullXml.Append(l_rs("IMPMODE").Value.ToString)
            Else
                l_strFullXml.Append("0")
            End If
            l_strFullXml.Append("</modrej>")

            ' The recordset is closed before the paged query reuses the same command.
            l_rs.Close()
            l_rs = Nothing

            l_strCondition.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTEOPTIMP LEFT OUTER JOIN ICS ON MDTEOPTIMP.IDICS = ICS.IDICS")
            'condition du nombre total d'éléments
            l_strCondition.Append(" WHERE MDTEOPTIMP.VPNAME = '")
            l_strCondition.Append(Entity_Name)
            l_strCondition.Append("'")


            l_strSQL.Append(" SELECT MDTTAB.IDICS,MDTTAB.LABEL,MDTTAB.DBSCHEMA,MDTTAB.DBTYPEMDTE,MDTTAB.DBTYPEPREL,MDTTAB.DBCREADEB,MDTTAB.DBMODIMP FROM (SELECT MDTEOPTIMP.IDICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS LABEL, MDTEOPTIMP.DBSCHEMA, MDTEOPTIMP.DBTYPEMDTE, MDTEOPTIMP.DBTYPEPREL, MDTEOPTIMP.DBCREADEB, MDTEOPTIMP.DBMODIMP, MDTEOPTIMP.DBCREACODE FROM MDTEOPTIMP LEFT OUTER JOIN ICS ON MDTEOPTIMP.IDICS = ICS.IDICS")
            l_strSQL.Append(" WHERE MDTEOPTIMP.VPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("') MDTTAB")

            l_strSQL.Append(" ORDER BY MDTTAB.LABEL ASC ")

            'calcule la pagination
            l_strFullXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCondition.ToString, l_oCmd, ""))

            l_oCmd.CommandText = LimitSql(l_strSQL.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            l_strSQL.Remove(0, l_strSQL.Length)

            l_strFullXml.Append("<lstoptimp>")

            l_rs = l_oCmd.Execute()

            If l_rs.EOF = False Then
                While l_rs.EOF = False


                    l_strFullXml.Append("<row>")
                    ' DbDataBinding writes the current row's fields into the builder. It is called
                    ' once per record, between the <row> tags.
                    DbDataBinding(l_strFullXml, l_rs, False, False)
                    l_strFullXml.Append("</row>")

                    l_rs.MoveNext()
                End While
            End If

            l_rs.Close()
            l_rs = Nothing

            l_strFullXml.Append("</lstoptimp>")

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplListOptImp = l_strFullXml.ToString


        Catch e As System.Exception

            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30007]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30007]" & e.Message)
            End If

        Finally
            l_strSQL = Nothing
            l_strCondition = Nothing

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de créer une option
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub ImplCreaOptImp(ByRef p_oValues As RequestData)

        ' Inserts one MDTEOPTIMP row for the entity. SIGN, CREADEB and MODIMP must be present:
        ' their ToString is called without a Nothing check, so a missing key fails and is reported
        ' as [30008]. Those three values act as switches that decide which detail columns are
        ' written. Every other numeric key is optional and becomes NULL when absent.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 4096)

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' Twenty-two columns. The fragments below follow this order exactly, each ending in a
            ' comma, until the VPNAME and VUNAME literals close the list.
            l_strSql.Append("INSERT INTO MDTEOPTIMP (IDICS,DBSIGN,DBSIGNACT,DBSCHEMA,DBTYPEMDTE,DBTYPEPREL,DBCREAICS,DBCREADEB,DBACTIVDEB,DBCONVIBAN,DBDEDUCBIC,DBCREACODE,DBPRESRUM,DBABSRUM,DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,VPNAME,VUNAME) values (")
            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
                l_strSql.Append(",")
            End If

            ' Only the exact text "1" turns signature on, storing DBSIGN 1 and DBSIGNACT from
            ' SIGNACT. Any other SIGN value stores "0,null", so SIGNACT is ignored.
            If Not String.Compare(p_oValues.Item("SIGN").ToString, "1") = 0 Then
                l_strSql.Append("0,null,")
            Else
                l_strSql.Append("1,")
                If p_oValues.Item("SIGNACT") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("SIGNACT").ToString()))
                    l_strSql.Append(",")
                End If
            End If

            If p_oValues.Item("SCHEMA") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("SCHEMA").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("TYPEMDTE") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("TYPEMDTE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("TYPEPREL") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("TYPEPREL").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("CREAICS") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("CREAICS").ToString()))
                l_strSql.Append(",")
            End If

            ' CREADEB "1" enables four detail columns filled from ACTIVDEB, CONVIBAN, DEDUCBIC and
            ' CREACODE. Otherwise DBCREADEB is 0 and those four are NULL, keeping the value count
            ' at five for this group.
            If Not String.Compare(p_oValues.Item("CREADEB").ToString, "1") = 0 Then
                l_strSql.Append("0,null,null,null,null,")
            Else
                l_strSql.Append("1,")

                If p_oValues.Item("ACTIVDEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("ACTIVDEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("CONVIBAN") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("CONVIBAN").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("DEDUCBIC") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("DEDUCBIC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("CREACODE") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("CREACODE").ToString()))
                    l_strSql.Append(",")
                End If
            End If


            If p_oValues.Item("PRESRUM") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("PRESRUM").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("ABSRUM") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("ABSRUM").ToString()))
                l_strSql.Append(",")
            End If

            ' MODIMP behaves differently from the other switches. Any value other than "1" is
            ' stored as its own number ("0" gives 0, "2" gives 2) while the five DBMOD* columns
            ' become NULL. Only "1" keeps those five detail columns. A non-numeric MODIMP fails in
            ' CLng.
            If Not String.Compare(p_oValues.Item("MODIMP").ToString, "1") = 0 Then
                l_strSql.Append(CLng(p_oValues.Item("MODIMP").ToString()))
                l_strSql.Append(",null,null,null,null,null,")
            Else
                l_strSql.Append("1,")

                If p_oValues.Item("MODCREAN") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("MODCREAN").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODICS") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("MODICS").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODRUM") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("MODRUM").ToString()))
                    l_strSql.Append(",")
                End If


                If p_oValues.Item("MODBANKDEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("MODBANKDEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODIBANDEB") Is Nothing Then
                    l_strSql.Append("null,")
                Else
                    l_strSql.Append(CLng(p_oValues.Item("MODIBANDEB").ToString()))
                    l_strSql.Append(",")
                End If

            End If


            l_strSql.Append("'")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("','")
            l_strSql.Append(User_Name)
            l_strSql.Append("')")

            l_oCmd.CommandText = l_strSql.ToString()
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            Return

        Catch e As System.Exception


            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30008]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30008]" & e.Message)
            End If

        Finally
            l_strSql = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites one MDTEOPTIMP row of the entity, selected by ICS, using the same switch rules as
    ''' ImplCreaOptImp. It returns True until the update has run, then False. SIGN, CREADEB and
    ''' MODIMP are again required keys. VUNAME is set to the current user.
    ''' </summary>
    Public Function ImplModOptImp(ByRef p_oValues As RequestData) As Boolean
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        ImplModOptImp = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("UPDATE MDTEOPTIMP SET ")
            l_strSql.Append("VUNAME='")
            l_strSql.Append(User_Name)
            l_strSql.Append("',")

            ' DBSIGN=0 also clears DBSIGNACT, so switching signature off drops any previously
            ' saved action value.
            If Not String.Compare(p_oValues.Item("SIGN").ToString, "1") = 0 Then
                l_strSql.Append("DBSIGN=0,DBSIGNACT=null,")
            Else
                l_strSql.Append("DBSIGN=1,")
                If p_oValues.Item("SIGNACT") Is Nothing Then
                    l_strSql.Append("DBSIGNACT=null,")
                Else
                    l_strSql.Append("DBSIGNACT=")
                    l_strSql.Append(CLng(p_oValues.Item("SIGNACT").ToString()))
                    l_strSql.Append(",")
                End If

            End If

            If p_oValues.Item("SCHEMA") Is Nothing Then
                l_strSql.Append("DBSCHEMA=null,")
            Else
                l_strSql.Append("DBSCHEMA=")
                l_strSql.Append(CLng(p_oValues.Item("SCHEMA").ToString()))
                l_strSql.Append(",")
            End If


            If p_oValues.Item("TYPEMDTE") Is Nothing Then
                l_strSql.Append("DBTYPEMDTE=null,")
            Else
                l_strSql.Append("DBTYPEMDTE=")
                l_strSql.Append(CLng(p_oValues.Item("TYPEMDTE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("TYPEPREL") Is Nothing Then
                l_strSql.Append("DBTYPEPREL=null,")
            Else
                l_strSql.Append("DBTYPEPREL=")
                l_strSql.Append(CLng(p_oValues.Item("TYPEPREL").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("CREAICS") Is Nothing Then
                l_strSql.Append("DBCREAICS=null,")
            Else
                l_strSql.Append("DBCREAICS=")
                l_strSql.Append(CLng(p_oValues.Item("CREAICS").ToString()))
                l_strSql.Append(",")
            End If

            ' Switching CREADEB off clears the four dependent columns in the same statement.
            If Not String.Compare(p_oValues.Item("CREADEB").ToString, "1") = 0 Then
                l_strSql.Append("DBCREADEB=0,DBACTIVDEB=null,DBCONVIBAN=null,DBDEDUCBIC=null,DBCREACODE=null,")
            Else
                l_strSql.Append("DBCREADEB=1,")

                If p_oValues.Item("ACTIVDEB") Is Nothing Then
                    l_strSql.Append("DBACTIVDEB=null,")
                Else
                    l_strSql.Append("DBACTIVDEB=")
                    l_strSql.Append(CLng(p_oValues.Item("ACTIVDEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("CONVIBAN") Is Nothing Then
                    l_strSql.Append("DBCONVIBAN=null,")
                Else
                    l_strSql.Append("DBCONVIBAN=")
                    l_strSql.Append(CLng(p_oValues.Item("CONVIBAN").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("DEDUCBIC") Is Nothing Then
                    l_strSql.Append("DBDEDUCBIC=null,")
                Else
                    l_strSql.Append("DBDEDUCBIC=")
                    l_strSql.Append(CLng(p_oValues.Item("DEDUCBIC").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("CREACODE") Is Nothing Then
                    l_strSql.Append("DBCREACODE=null,")
                Else
                    l_strSql.Append("DBCREACODE=")
                    l_strSql.Append(CLng(p_oValues.Item("CREACODE").ToString()))
                    l_strSql.Append(",")
                End If
            End If


            If p_oValues.Item("PRESRUM") Is Nothing Then
                l_strSql.Append("DBPRESRUM=null,")
            Else
                l_strSql.Append("DBPRESRUM=")
                l_strSql.Append(CLng(p_oValues.Item("PRESRUM").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("ABSRUM") Is Nothing Then
                l_strSql.Append("DBABSRUM=null,")
            Else
                l_strSql.Append("DBABSRUM=")
                l_strSql.Append(CLng(p_oValues.Item("ABSRUM").ToString()))
                l_strSql.Append(",")
            End If

            ' The MODIMP block is last in the SET list. Its non-"1" branch ends at
            ' DBMODIBANDEB=null and its "1" branch ends at the DBMODIBANDEB assignment, both with
            ' no trailing comma before the WHERE clause.
            If Not String.Compare(p_oValues.Item("MODIMP").ToString, "1") = 0 Then
                l_strSql.Append("DBMODIMP=")
                l_strSql.Append(CLng(p_oValues.Item("MODIMP").ToString()))
                l_strSql.Append(",DBMODCREAN=null,DBMODICS=null,DBMODRUM=null,DBMODBANKDEB=null,DBMODIBANDEB=null")
            Else
                l_strSql.Append("DBMODIMP=1,")

                If p_oValues.Item("MODCREAN") Is Nothing Then
                    l_strSql.Append("DBMODCREAN=null,")
                Else
                    l_strSql.Append("DBMODCREAN=")
                    l_strSql.Append(CLng(p_oValues.Item("MODCREAN").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODICS") Is Nothing Then
                    l_strSql.Append("DBMODICS=null,")
                Else
                    l_strSql.Append("DBMODICS=")
                    l_strSql.Append(CLng(p_oValues.Item("MODICS").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODRUM") Is Nothing Then
                    l_strSql.Append("DBMODRUM=null,")
                Else
                    l_strSql.Append("DBMODRUM=")
                    l_strSql.Append(CLng(p_oValues.Item("MODRUM").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODBANKDEB") Is Nothing Then
                    l_strSql.Append("DBMODBANKDEB=null,")
                Else
                    l_strSql.Append("DBMODBANKDEB=")
                    l_strSql.Append(CLng(p_oValues.Item("MODBANKDEB").ToString()))
                    l_strSql.Append(",")
                End If

                If p_oValues.Item("MODIBANDEB") Is Nothing Then
                    l_strSql.Append("DBMODIBANDEB=null")
                Else
                    l_strSql.Append("DBMODIBANDEB=")
                    l_strSql.Append(CLng(p_oValues.Item("MODIBANDEB").ToString()))
                End If
            End If

            l_strSql.Append(" WHERE MDTEOPTIMP.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            ' The row is chosen by ICS, with IS NULL for the entity-wide row because equality with
            ' NULL never matches. An ICS that matches nothing changes no row and raises no error.
            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append(" AND MDTEOPTIMP.IDICS IS NULL")
            Else
                l_strSql.Append(" AND MDTEOPTIMP.IDICS = ")
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
            End If


            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplModOptImp = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30009]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30009]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Function

    ''' PURPOSE: Delete OptImp tuple from MDTEOPTIMP where identifier is param.
    ''' 
    ''' 
    ''' ------------------------------------------------------------------------------------------------------------------------------
    ''' <param name="p_oValues">Identifier list with next  Delimiter</param>
    ''' <returns>boolean</returns>
    ''' ------------------------------------------------------------------------------------------------------------------------------

    Public Function ImplDelOptImp(ByRef p_oValues As RequestData) As Boolean

        ' Deletes import-option rows of the entity by the same three modes as ImplDelCycle,
        ' applied to MDTEOPTIMP and its IDICS column. The first mode deletes only the entity-wide
        ' row. The second is one subquery-driven DELETE with an optional exclusion list. The third
        ' is batched deletes of explicit ids, committed in one transaction.
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_strFromClause As New StringBuilder("", 512)

        Dim l_strspRef_DelimBeg As String = ""
        Dim l_strspRef_DelimIns As String = ""

        Dim l_strSpRefAllMode As String = ""
        Dim l_strSpRefRaised As String = ""

        Dim l_strAggregate As New StringBuilder("", 2048)
        Dim l_strSplitArray() As String = Nothing

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Dim i, eg As Integer
        Dim l_iTransLevel As Integer = 0


        Dim l_bolAllFromList As Boolean = False


        ImplDelOptImp = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strFromClause.Append(" AND MDTEOPTIMP.VPNAME = '")
            l_strFromClause.Append(Entity_Name)
            l_strFromClause.Append("' ")

            ' Both ALL and NB_REF must exist, with ALL equal to "1" and NB_REF equal to the
            ' literal µREF_=, before only the null-IDICS row is removed without a transaction.
            If Not (p_oValues.Item("ALL") Is Nothing) AndAlso Not (p_oValues.Item("NB_REF") Is Nothing) AndAlso String.Compare(p_oValues.Item("ALL").ToString(), "1") = 0 AndAlso String.Compare(p_oValues.Item("NB_REF").ToString(), "µREF_=") = 0 Then
                l_bolAllFromList = True
            End If

            If l_bolAllFromList Then

                l_strSql.Append("DELETE FROM MDTEOPTIMP WHERE MDTEOPTIMP.IDICS IS NULL ")
                l_strSql.Append(l_strFromClause.ToString())
                l_oCmd.CommandText = l_strSql.ToString()
                l_strSql.Remove(0, l_strSql.Length)

                l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            Else
                If Not (p_oValues.Item("NB_REF") Is Nothing) Then
                    l_strspRef_DelimBeg = p_oValues.Item("NB_REF").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RMV") Is Nothing) Then
                    l_strspRef_DelimIns = p_oValues.Item("NB_REF_RMV").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_ALL") Is Nothing) Then
                    l_strSpRefAllMode = p_oValues.Item("NB_REF_ALL").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RQ") Is Nothing) Then
                    l_strSpRefRaised = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
                End If
                ' A non-empty decoded NB_REF_RQ is swapped for a fixed select of every IDICS of
                ' this entity. It only serves to make the ALL branch delete.
                If Not String.IsNullOrEmpty(l_strSpRefRaised) Then
                    l_strSpRefRaised = "SELECT IDICS FROM MDTEOPTIMP WHERE VPNAME = '" & Entity_Name & "'"
                End If

                goAsyncMode(l_strSpRefAllMode, l_strSpRefRaised, l_strspRef_DelimIns, l_strspRef_DelimBeg, l_strAggregate, l_strSplitArray, l_oCmd, "MDTEOPTIMP", "MDTEOPTIMP.IDICS", "", False)

                ' The transaction starts after goAsyncMode has prepared the aggregate and split
                ' array. l_iTransLevel stays 0 for failures before this point.
                l_iTransLevel = l_oCnx.BeginTrans()

                ' In ALL mode the null-IDICS row is never matched by IN, and ids left in
                ' l_strAggregate are excluded with NOT IN.
                If String.Compare(l_strSpRefAllMode, "ALL") = 0 Then

                    If Not String.IsNullOrEmpty(l_strSpRefRaised) Then

                        l_strSql.Append("DELETE FROM MDTEOPTIMP ")
                        l_strSql.Append(" WHERE MDTEOPTIMP.IDICS in (")
                        l_strSql.Append(l_strSpRefRaised)
                        l_strSql.Append(") ")
                        l_strSql.Append(l_strFromClause.ToString())

                        If l_strAggregate.Length Then
                            l_strSql.Append(" and MDTEOPTIMP.IDICS not in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(")")
                        End If
                        l_oCmd.CommandText = l_strSql.ToString()
                        l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    ' Each element after index 0 contributes the number after its first '='. Ids
                    ' are flushed as a DELETE once the list exceeds 2500 characters or after the
                    ' last element, and the list is cleared after each flush.
                    For i = 1 To l_strSplitArray.GetLength(0) - 1
                        eg = l_strSplitArray(i).IndexOf("="c)
                        If l_strAggregate.Length = 0 Then
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        Else
                            l_strAggregate.Append(",")
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        End If
                        If l_strAggregate.Length > 2500 Or i = l_strSplitArray.GetLength(0) - 1 Then

                            l_strSql.Append("DELETE FROM MDTEOPTIMP ")
                            l_strSql.Append(" WHERE MDTEOPTIMP.IDICS in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(") ")
                            l_strSql.Append(l_strFromClause.ToString())
                            l_oCmd.CommandText = l_strSql.ToString()
                            l_strSql.Remove(0, l_strSql.Length)

                            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            l_strAggregate.Remove(0, l_strAggregate.Length)

                        End If
                    Next
                End If

                ' All batches commit together.
                l_oCnx.CommitTrans()

            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplDelOptImp = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30010]" & e.Message)
            End If

        Finally
            l_strFromClause = Nothing
            l_strSql = Nothing
            l_strAggregate = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the XML for the import-option add/edit form. It contains the paging echoes, an
    ''' &lt;activtiers/&gt; flag taken from GESTION_REGLE, then either the ADD echo with
    ''' &lt;all/&gt; or the stored row for MOD, then &lt;cmd&gt;. The CREAN default is written back
    ''' into the caller's RequestData before the ADD echo.
    ''' </summary>
    Public Function ImplViewOptImp(ByVal p_strCmd As String, ByVal p_strIdIcs As String, ByRef p_oValues As RequestData) As String

        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing


        ImplViewOptImp = ""

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            If p_oValues.Item("CREAN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CREAN").ToString()) Then
                p_oValues.Item("CREAN") = Entity_Name.Trim()
            End If

            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                l_strXml.Append("<pgcur>")
                l_strXml.Append(p_oValues.Item("PG_CUR"))
                l_strXml.Append("</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                l_strXml.Append("<pgnb>")
                l_strXml.Append(p_oValues.Item("PG_NB"))
                l_strXml.Append("</pgnb>")
            End If

            ' Reads VALIDTIERS for the entity from GESTION_REGLE, reusing l_strSql for the query
            ' text.
            l_strSql.Append("select VALIDTIERS from GESTION_REGLE where VPNAME='")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            l_oCmd.CommandText = l_strSql.ToString
            l_rs = l_oCmd.Execute()
            ' <activtiers/> is added when the entity has no GESTION_REGLE row or when VALIDTIERS
            ' equals 1. Any other stored value leaves it out.
            If l_rs.EOF = False Then
                If CInt(l_rs("VALIDTIERS").Value) = 1 Then
                    l_strXml.Append("<activtiers/>")
                End If
            Else
                l_strXml.Append("<activtiers/>")
            End If

            ' The recordset is closed before the ADD or MOD branch issues further commands on the
            ' same connection.
            l_rs.Close()
            l_rs = Nothing


            If String.Compare(p_strCmd, "ADD") = 0 Then

                ' A non-zero count of null-IDICS rows adds <all/>, marking that the entity-wide
                ' option row already exists.
                l_oCmd.CommandText = "SELECT COUNT(*) FROM MDTEOPTIMP WHERE IDICS IS NULL AND VPNAME = '" & Entity_Name & "'"
                If CInt(l_oCmd.Execute().Fields(0).Value) <> 0 Then
                    l_strXml.Append("<all/>")
                End If

                m_ViewOptImpAdd(l_strXml, p_oValues)

                l_strXml.Append("<cmd>ADD</cmd>")

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then

                m_ViewOptImpMod(l_strXml, p_strIdIcs, l_oCmd)
                l_strXml.Append("<cmd>MOD</cmd>")
            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplViewOptImp = l_strXml.ToString()

        Catch ex As System.Exception

            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30011]" & ex.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Echoes each request key as an element named exactly as the key, holding the trimmed value
    ''' inside CDATA. Key SCHEMA with value "1 " gives
    ''' &lt;SCHEMA&gt;&lt;![CDATA[1]]&gt;&lt;/SCHEMA&gt;. A Nothing value leaves an empty CDATA.
    ''' </summary>
    Private Sub m_ViewOptImpAdd(ByRef p_strXml As StringBuilder, ByRef p_oValues As RequestData)

        Dim EnumKeys As IEnumerator

        Try
            EnumKeys = p_oValues.Keys.GetEnumerator
            While (EnumKeys.MoveNext)
                p_strXml.Append("<")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append("><![CDATA[")
                If Not (p_oValues.Item(EnumKeys.Current.ToString)) Is Nothing Then
                    p_strXml.Append(p_oValues.Item(EnumKeys.Current.ToString).ToString.Trim)
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append(">")
            End While

        Catch ex As System.Exception
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30012]" & ex.Message)
            End If
        Finally
            EnumKeys = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads one stored import-option row and binds its columns into the XML with DbDataBinding.
    ''' IDICS is aliased ICS and the label ICS_LABEL. An empty p_strIdIcs selects the entity-wide
    ''' row and adds &lt;all/&gt;. The caller's command and connection are reused, so only the
    ''' recordset is released on failure.
    ''' </summary>
    Private Sub m_ViewOptImpMod(ByRef p_strXml As StringBuilder, ByVal p_strIdIcs As String, ByRef p_oCmd As ADODB.Command)

        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Try
            l_strSql.Append("SELECT MDTEOPTIMP.IDICS AS ICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL,DBSCHEMA,DBTYPEMDTE,DBTYPEPREL,DBCREAICS,DBCREADEB,DBACTIVDEB,DBCONVIBAN,DBDEDUCBIC,DBPRESRUM,DBABSRUM,DBMODIMP,DBMODCREAN,DBMODICS,DBMODRUM,DBMODBANKDEB,DBMODIBANDEB,DBSIGN,DBSIGNACT,DBCREACODE")
            l_strSql.Append(" FROM MDTEOPTIMP LEFT OUTER JOIN ICS ON MDTEOPTIMP.IDICS = ICS.IDICS")
            l_strSql.Append(" WHERE ")
            If String.IsNullOrEmpty(p_strIdIcs) Then
                l_strSql.Append(" MDTEOPTIMP.IDICS IS NULL ")
                p_strXml.Append("<all/>")
            Else
                l_strSql.Append(" MDTEOPTIMP.IDICS = ")
                l_strSql.Append(p_strIdIcs)
            End If


            l_strSql.Append(" AND MDTEOPTIMP.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            p_oCmd.CommandText = l_strSql.ToString
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            If l_rs.EOF = False Then
                DbDataBinding(p_strXml, l_rs, False, False)
            End If

            l_rs.Close()
            l_rs = Nothing
            Return


        Catch e As System.Exception

            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30013]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30013]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Sub

#End Region

#Region " OPTION Import - Mode de rejet Import "

    ''' <summary>
    ''' Replaces the entity's import reject mode: every MDTEMODEIMP row of the entity is deleted,
    ''' then one row is inserted, inside a single transaction. After a successful call the entity
    ''' has exactly one row, which ImplListOptImp reads as &lt;modrej&gt;. p_strModeRej is placed
    ''' directly in VALUES, so it must be numeric SQL literal text.
    ''' </summary>
    Public Sub ImplSaveModRejOptImp(ByVal p_strModeRej As String)

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_iTransLevel As Integer = 0

        Try
            'init command with active connection
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            ' The transaction opens before the access check. A refused access therefore reaches
            ' the catch with a non-zero level and is handed to FreeDbContext as an open
            ' transaction.
            l_iTransLevel = l_oCnx.BeginTrans()

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("DELETE FROM MDTEMODEIMP WHERE VPNAME ='")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")
            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            ' The delete must run before the insert in the same transaction, so the entity never
            ' has two mode rows and a failed insert leaves the old row uncommitted-deleted.
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            l_strSql.Append("INSERT INTO MDTEMODEIMP (IMPMODE,VPNAME) VALUES (")
            l_strSql.Append(p_strModeRej)
            l_strSql.Append(",'")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("')")
            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'on commit la transaction
            l_oCnx.CommitTrans()

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

        Catch ex As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30014]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30014]" & ex.Message)
            End If

        End Try
    End Sub

#End Region

#Region "BASE URL"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de lister les  BaseUrl disponibles 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplLstBaseUrl(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Lists the entity's base URLs by delegating to ListBaseUrl with the scope "MANDATFR", the
        ' entity name, the paging strings and the DSN type. This method only provides the
        ' connection, the access check and the error wrapping, and returns the helper's XML
        ' unchanged.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strFullXml As New StringBuilder("", 4096)

        ImplLstBaseUrl = ""

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strFullXml.Append(ListBaseUrl(l_oCmd, "MANDATFR", Entity_Name, p_strCurrentPage, p_strPageSize, Dsn_FiType))

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplLstBaseUrl = l_strFullXml.ToString

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30015]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30015]" & e.Message)
            End If

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de créer une URL de base
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub ImplCreaBaseUrl(ByRef p_oValues As RequestData)

        ' Creates one base URL through CreateBaseUrl under the "MANDATFR" scope. URLBASE must be
        ' present in the request: its ToString is called without a Nothing check, so a missing key
        ' is reported as [30016].
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If
            CreateBaseUrl(l_oCmd, p_oValues.Item("URLBASE").ToString, "MANDATFR", Entity_Name)

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30016]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30016]" & e.Message)
            End If

        End Try

    End Sub

    ''' PURPOSE: Delete base URL entries where identifier is param.
    ''' 
    ''' 
    ''' ------------------------------------------------------------------------------------------------------------------------------
    ''' <param name="p_oValues">Identifier list with next  Delimiter</param>
    ''' <returns>boolean</returns>
    ''' ------------------------------------------------------------------------------------------------------------------------------

    Public Function ImplDelBaseUrl(ByRef p_oValues As RequestData) As Boolean

        ' Deletes base URLs through DeleteBaseUrl and returns its Boolean unchanged. The NB_REF*
        ' keys are collected as in the other delete methods. Here the fixed subquery selects
        ' BASEURL values from LSTURLBASE for the entity.
        Dim l_strSpRef_DelimBeg As String = ""
        Dim l_strSpRef_DelimIns As String = ""
        Dim l_strSpRefAllMode As String = ""
        Dim l_strSpRefRaised As String = ""

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_iTransLevel As Integer = 0

        ImplDelBaseUrl = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            If Not (p_oValues.Item("NB_REF") Is Nothing) Then
                l_strSpRef_DelimBeg = p_oValues.Item("NB_REF").ToString()
            End If
            If Not (p_oValues.Item("NB_REF_RMV") Is Nothing) Then
                l_strSpRef_DelimIns = p_oValues.Item("NB_REF_RMV").ToString()
            End If
            If Not (p_oValues.Item("NB_REF_ALL") Is Nothing) Then
                l_strSpRefAllMode = p_oValues.Item("NB_REF_ALL").ToString()
            End If
            If Not (p_oValues.Item("NB_REF_RQ") Is Nothing) Then
                l_strSpRefRaised = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
            End If
            ' As in the other delete methods, a non-empty decoded NB_REF_RQ is replaced by the
            ' fixed entity-scoped BASEURL query.
            If Not String.IsNullOrEmpty(l_strSpRefRaised) Then
                l_strSpRefRaised = "SELECT BASEURL FROM LSTURLBASE WHERE VPNAME = '" & Entity_Name & "'"
            End If

            ' DeleteBaseUrl receives the open command and connection together with the transaction
            ' level variable. The catch passes the same variable to FreeDbContext, so it reflects
            ' whatever level was in place when the helper failed.
            ImplDelBaseUrl = DeleteBaseUrl(l_oCmd, l_oCnx, l_iTransLevel, l_strSpRef_DelimBeg, l_strSpRef_DelimIns, l_strSpRefAllMode, l_strSpRefRaised, "MANDATFR", Entity_Name)

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30017]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30017]" & e.Message)
            End If
        End Try

    End Function

#End Region

#Region "RUM"

    Public Function ImplListRum(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns one page of RUM composition rows as <lstrum>, joining MDTECOMPRUM to ENTITE on
        ' VPNAME and sorting by entity name. Each <row> carries the trimmed VPNAME as <id>, the
        ' entity name in CDATA as <lab>, and COMPTYPE as <compo>.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Dim l_strFullXml As New StringBuilder("", 4096)
        Dim l_strCondition As New StringBuilder("", 1024)

        ImplListRum = ""

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strCondition.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTECOMPRUM,ENTITE WHERE MDTECOMPRUM.VPNAME = ENTITE.VPNAME")

            'condition du nombre total d'éléments
            If Entity_Type = 2 Then
                ' For an entity of type 2, both queries cover the entity itself and every entity
                ' whose ATTACH_ENTITY names it. Any other type sees only its own row. The count
                ' query and the data query apply the same branch, so pagination and rows agree.
                l_strCondition.Append(" AND (ENTITE.VPNAME = '")
                l_strCondition.Append(Entity_Name)
                l_strCondition.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                l_strCondition.Append(Entity_Name)
                l_strCondition.Append("')) ")
            Else
                l_strCondition.Append(" AND ENTITE.VPNAME = '")
                l_strCondition.Append(Entity_Name)
                l_strCondition.Append("'")
            End If

            l_strSQL.Append(" SELECT  MDTECOMPRUM.VPNAME,ENTITE.NOM,MDTECOMPRUM.COMPTYPE FROM MDTECOMPRUM,ENTITE WHERE MDTECOMPRUM.VPNAME = ENTITE.VPNAME")

            If Entity_Type = 2 Then
                l_strSQL.Append(" AND (ENTITE.VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("')) ")
            Else
                l_strSQL.Append(" AND ENTITE.VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("'")
            End If

            l_strSQL.Append(" ORDER BY ENTITE.NOM ASC ")

            'calcule la pagination
            l_strFullXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCondition.ToString, l_oCmd, ""))

            l_oCmd.CommandText = LimitSql(l_strSQL.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            l_strSQL.Remove(0, l_strSQL.Length)

            l_strFullXml.Append("<lstrum>")
            l_rs = l_oCmd.Execute()

            If l_rs.EOF = False Then
                While l_rs.EOF = False
                    l_strFullXml.Append("<row>")
                    l_strFullXml.Append("<id>")
                    ' VPNAME is trimmed because its text becomes the id passed back to ImplViewRum
                    ' for MOD. NOM goes into CDATA since it is free text, while COMPTYPE is a
                    ' number.
                    l_strFullXml.Append(l_rs("VPNAME").Value.ToString().Trim)
                    l_strFullXml.Append("</id>")

                    l_strFullXml.Append("<lab><![CDATA[")
                    l_strFullXml.Append(l_rs("NOM").Value)
                    l_strFullXml.Append("]]></lab>")

                    l_strFullXml.Append("<compo>")
                    l_strFullXml.Append(l_rs("COMPTYPE").Value)
                    l_strFullXml.Append("</compo>")

                    l_strFullXml.Append("</row>")

                    l_rs.MoveNext()
                End While
            End If

            l_rs.Close()
            l_rs = Nothing

            l_strFullXml.Append("</lstrum>")

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplListRum = l_strFullXml.ToString


        Catch e As System.Exception

            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30018]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30018]" & e.Message)
            End If

        Finally
            l_strSQL = Nothing
            l_strCondition = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the XML for the RUM composition form. For ADD it prefills the creditor from the
    ''' entity only when the entity has no MDTECOMPRUM row yet, then echoes the request. For MOD it
    ''' reads the stored composition through m_ViewRumMod. Paging values are echoed first and
    ''' &lt;cmd&gt; last.
    ''' </summary>
    Public Function ImplViewRum(ByVal p_strCmd As String, ByVal p_strVpName As String, ByRef p_oValues As RequestData) As String

        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        ImplViewRum = ""

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                l_strXml.Append("<pgcur>")
                l_strXml.Append(p_oValues.Item("PG_CUR"))
                l_strXml.Append("</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                l_strXml.Append("<pgnb>")
                l_strXml.Append(p_oValues.Item("PG_NB"))
                l_strXml.Append("</pgnb>")
            End If

            If String.Compare(p_strCmd, "ADD") = 0 Then

                l_oCmd.CommandText = "SELECT COUNT(*) FROM MDTECOMPRUM WHERE VPNAME = '" & Entity_Name & "'"
                ' If the entity already has a composition row, CREANRUM and CREANRUM_LABEL are
                ' blanked. Otherwise they are set to the entity's short and full names. Both
                ' writes go into the caller's RequestData and come out through m_ViewRumAdd.
                If CInt(l_oCmd.Execute().Fields(0).Value) > 0 Then
                    p_oValues.Item("CREANRUM") = ""
                    p_oValues.Item("CREANRUM_LABEL") = ""
                Else
                    p_oValues.Item("CREANRUM") = Entity_Name.Trim
                    p_oValues.Item("CREANRUM_LABEL") = FullEntity_Name.Trim()
                End If

                m_ViewRumAdd(l_strXml, p_oValues)
                l_strXml.Append("<cmd>ADD</cmd>")

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then

                m_ViewRumMod(l_strXml, p_strVpName, l_oCmd)
                l_strXml.Append("<cmd>MOD</cmd>")

            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplViewRum = l_strXml.ToString()

        Catch ex As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30019]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30019]" & ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Echoes each request key, including the CREANRUM values set by ImplViewRum, as an element
    ''' named after the key with the trimmed value in CDATA. A Nothing value leaves an empty CDATA.
    ''' </summary>
    Private Sub m_ViewRumAdd(ByRef p_strXml As StringBuilder, ByRef p_oValues As RequestData)

        Dim EnumKeys As IEnumerator

        Try
            EnumKeys = p_oValues.Keys.GetEnumerator
            While (EnumKeys.MoveNext)
                p_strXml.Append("<")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append("><![CDATA[")
                If Not (p_oValues.Item(EnumKeys.Current.ToString)) Is Nothing Then
                    p_strXml.Append(p_oValues.Item(EnumKeys.Current.ToString).ToString.Trim)
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append(">")
            End While

        Catch ex As System.Exception
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30020]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30020]" & ex.Message)
            End If
        Finally
            EnumKeys = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads the composition of one entity. For type 2 that is p_strVpName, which may be an
    ''' attached entity; otherwise it is always the caller's own Entity_Name. CREANRUM and its label
    ''' come from the same choice: the ENTITE name for type 2, FullEntity_Name otherwise. COMPTYPE 0
    ''' adds only its tag. COMPTYPE 1 also unpacks COMPVAL. Nothing is added when no row matches.
    ''' </summary>
    Private Sub m_ViewRumMod(ByRef p_strXml As StringBuilder, ByVal p_strVpName As String, ByRef p_oCmd As ADODB.Command)

        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing
        Dim nvcBind As NameValueCollection = Nothing
        Dim EnumKeys As IEnumerator

        Try

            l_strSql.Append("SELECT MDTECOMPRUM.COMPTYPE, MDTECOMPRUM.COMPVAL, ENTITE.NOM  FROM MDTECOMPRUM,ENTITE WHERE ")
            l_strSql.Append(" MDTECOMPRUM.VPNAME = ENTITE.VPNAME AND MDTECOMPRUM.VPNAME = '")
            l_strSql.Append(If((Entity_Type = 2), p_strVpName, Entity_Name))
            l_strSql.Append("'")

            p_oCmd.CommandText = l_strSql.ToString
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            If l_rs.EOF = False Then
                If Entity_Type = 2 Then
                    p_strXml.Append("<CREANRUM>")
                    p_strXml.Append(p_strVpName)
                    p_strXml.Append("</CREANRUM>")

                    p_strXml.Append("<CREANRUM_LABEL>")
                    p_strXml.Append(l_rs("NOM").Value)
                    p_strXml.Append("</CREANRUM_LABEL>")
                Else
                    p_strXml.Append("<CREANRUM>")
                    p_strXml.Append(Entity_Name)
                    p_strXml.Append("</CREANRUM>")

                    p_strXml.Append("<CREANRUM_LABEL>")
                    p_strXml.Append(FullEntity_Name)
                    p_strXml.Append("</CREANRUM_LABEL>")
                End If


                If CInt(l_rs("COMPTYPE").Value) = 0 Then
                    p_strXml.Append("<comptype>0</comptype>")
                End If

                If CInt(l_rs("COMPTYPE").Value) = 1 Then
                    p_strXml.Append("<comptype>1</comptype>")

                    ' COMPVAL is stored as URL query-string text, the DATA value written by
                    ' ImplCreaRum and ImplModRum. HttpUtility.ParseQueryString splits it into
                    ' decoded name/value pairs.
                    nvcBind = HttpUtility.ParseQueryString(l_rs("COMPVAL").Value.ToString())

                    EnumKeys = nvcBind.Keys.GetEnumerator

                    ' parse la query string calculer
                    While (EnumKeys.MoveNext())

                        ' listselected holds bracketed items, each rewritten as an element:
                        ' "[3][7]" becomes <lstselect><item i="3"/><item i="7"/></lstselect>. The
                        ' item text is not escaped before it goes into the attribute.
                        If (String.Compare(EnumKeys.Current.ToString, "listselected") = 0) Then
                            p_strXml.Append("<lstselect>")
                            p_strXml.Append(nvcBind(EnumKeys.Current.ToString).ToString().Replace("[", "<item i=" & Chr(34)).Replace("]", Chr(34) & "/>"))
                            p_strXml.Append("</lstselect>")

                        Else
                            ' Every other pair is echoed as an element named after the key, with
                            ' the trimmed value in CDATA.
                            p_strXml.Append("<")
                            p_strXml.Append(EnumKeys.Current.ToString)
                            p_strXml.Append("><![CDATA[")
                            If Not (nvcBind(EnumKeys.Current.ToString)) Is Nothing Then
                                p_strXml.Append(nvcBind(EnumKeys.Current.ToString).ToString.Trim)
                            End If
                            p_strXml.Append("]]></")
                            p_strXml.Append(EnumKeys.Current.ToString)
                            p_strXml.Append(">")
                        End If

                    End While
                End If

            End If

            l_rs.Close()
            l_rs = Nothing

            Return

        Catch e As System.Exception

            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30021]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30021]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
            nvcBind = Nothing
            EnumKeys = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one MDTECOMPRUM row: owning entity, composition type, composition text and author.
    ''' Text values are written as N'' literals, so they are stored as Unicode, with single quotes
    ''' doubled.
    ''' </summary>
    Public Sub ImplCreaRum(ByRef p_oValues As RequestData)

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 4096)

        Try

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("INSERT INTO MDTECOMPRUM (VPNAME,COMPTYPE,COMPVAL,VUNAME) VALUES (")
            ' A missing CREANRUM stores a NULL VPNAME. When present, a type-2 entity stores the
            ' supplied name, while any other type stores its own Entity_Name whatever was
            ' supplied.
            If p_oValues.Item("CREANRUM") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(If((Entity_Type = 2), p_oValues.Item("CREANRUM").ToString().Replace("'", "''"), Entity_Name))
                l_strSql.Append("',")
            End If

            ' The comptype key is required. "0" stores COMPTYPE 0 with a NULL COMPVAL. Any other
            ' value stores COMPTYPE 1 with DATA as COMPVAL, the query-string text later unpacked
            ' by m_ViewRumMod; in that case DATA must also be present.
            If String.Compare(p_oValues.Item("comptype").ToString(), "0") = 0 Then
                l_strSql.Append("0,null,")
            Else
                l_strSql.Append("1,N'")
                l_strSql.Append(p_oValues.Item("DATA").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            l_strSql.Append("'")
            l_strSql.Append(User_Name)
            l_strSql.Append("')")

            l_oCmd.CommandText = l_strSql.ToString()
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            Return

        Catch e As System.Exception


            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30022]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30022]" & e.Message)
            End If

        Finally
            l_strSql = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the composition of one entity's MDTECOMPRUM row and returns False once the update
    ''' has run, True before that. The target is chosen as in ImplCreaRum: for type 2 the supplied
    ''' CREANRUM, which must then be present, otherwise Entity_Name.
    ''' </summary>
    Public Function ImplModRum(ByRef p_oValues As RequestData) As Boolean
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        ImplModRum = True

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("UPDATE MDTECOMPRUM SET ")
            l_strSql.Append("VUNAME='")
            l_strSql.Append(User_Name)
            l_strSql.Append("',")

            ' Switching to type 0 also clears COMPVAL, so no stale query-string text remains for
            ' m_ViewRumMod to parse.
            If String.Compare(p_oValues.Item("comptype").ToString(), "0") = 0 Then
                l_strSql.Append("COMPTYPE=0,COMPVAL=null")
            Else
                l_strSql.Append("COMPTYPE=1,COMPVAL=N'")
                l_strSql.Append(p_oValues.Item("DATA").ToString().Replace("'", "''"))
                l_strSql.Append("'")
            End If

            l_strSql.Append(" WHERE MDTECOMPRUM.VPNAME = '")
            ' Quotes in CREANRUM are doubled before it enters the WHERE literal. A name matching
            ' no row updates nothing without error.
            l_strSql.Append(If((Entity_Type = 2), p_oValues.Item("CREANRUM").ToString().Replace("'", "''"), Entity_Name))
            l_strSql.Append("'")

            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplModRum = False


        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30023]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30023]" & e.Message)
            End If
        Finally
            l_strSql = Nothing
        End Try
    End Function

#End Region

#Region "OPTION preTraitement PDF"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de récupérer les options de pre-traitement des PDF
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplViewOptPdf() As String

        ' Returns the entity's PDF pre-processing options as flat tags: <OPACH> from FEMPTY,
        ' <OPATR> from FENG, <OPASP> from FSIMPLE and <OPAVP> from FVERIFPDF. An entity with no
        ' MDTOPTPDF row gets an empty string. l_strXml holds only the SQL text here; the XML is
        ' built in l_strFullXml.
        Dim l_strXml As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strFullXml As New StringBuilder("", 4096)

        ImplViewOptPdf = ""

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strXml.Append("SELECT FEMPTY, FENG, FSIMPLE, FSELECT, FVERIFPDF FROM MDTOPTPDF WHERE VPNAME = '")
            l_strXml.Append(Entity_Name)
            l_strXml.Append("'")

            l_oCmd.CommandText = l_strXml.ToString()
            l_strXml.Remove(0, l_strXml.Length)

            l_rs = l_oCmd.Execute()

            If l_rs.EOF = False Then
                l_strFullXml.Append("<OPACH>")
                l_strFullXml.Append(l_rs("FEMPTY").Value)
                l_strFullXml.Append("</OPACH>")
                l_strFullXml.Append("<OPATR>")
                l_strFullXml.Append(l_rs("FENG").Value)
                l_strFullXml.Append("</OPATR>")

                ' When FSIMPLE is 1, FSELECT's stored text is appended raw right after
                ' <OPASP>1</OPASP>. ImplSaveOptPdf writes that text as a run of <CKxxx>1</CKxxx>
                ' elements, so the checked flags appear as sibling tags in the output. Any other
                ' FSIMPLE value reports 0 and leaves FSELECT out.
                If CInt(l_rs("FSIMPLE").Value) = 1 Then
                    l_strFullXml.Append("<OPASP>1</OPASP>")
                    l_strFullXml.Append(l_rs("FSELECT").Value)
                Else
                    l_strFullXml.Append("<OPASP>0</OPASP>")
                End If

                l_strFullXml.Append("<OPAVP>")
                l_strFullXml.Append(l_rs("FVERIFPDF").Value)
                l_strFullXml.Append("</OPAVP>")
            End If


            l_rs.Close()
            l_rs = Nothing

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplViewOptPdf = l_strFullXml.ToString


        Catch e As System.Exception

            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30024]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30024]" & e.Message)
            End If

        Finally
            l_strXml = Nothing
            l_strFullXml = Nothing

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de sauvegarder les options de pre-traitement des PDF
    ''' </summary>
    ''' <param name="p_oValues">hashtable des param de l'option pre-treatement</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub ImplSaveOptPdf(ByRef p_oValues As RequestData)

        ' Replaces the entity's MDTOPTPDF row: a delete and an insert committed in one
        ' transaction. OPACH, OPATR, OPASP and OPAVP are required numeric keys, converted with
        ' CLng. A missing or non-numeric one fails as [30025] and the transaction level goes to
        ' FreeDbContext.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 4096)
        Dim l_iTransLevel As Integer = 0


        Try
            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            'on demarre la transaction
            l_iTransLevel = l_oCnx.BeginTrans()

            l_strSql.Append("DELETE FROM MDTOPTPDF WHERE VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            l_oCmd.CommandText = l_strSql.ToString()

            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_strSql.Remove(0, l_strSql.Length)

            l_strSql.Append("INSERT INTO MDTOPTPDF (FEMPTY, FENG, FSIMPLE, FSELECT, FVERIFPDF, VPNAME) VALUES (")
            l_strSql.Append(CLng(p_oValues.Item("OPACH").ToString()))
            l_strSql.Append(",")
            l_strSql.Append(CLng(p_oValues.Item("OPATR").ToString()))
            l_strSql.Append(",")
            l_strSql.Append(CLng(p_oValues.Item("OPASP").ToString()))
            l_strSql.Append(",")

            ' The exact text "1" in OPASP stores FSELECT as a string of flag elements, one for
            ' each of the fourteen CK keys present in the request; their values are ignored.
            ' Example: only CKNDE and CKLSI present gives '<CKNDE>1</CKNDE><CKLSI>1</CKLSI>', and
            ' none present gives an empty string. Any other OPASP value stores NULL.
            If String.Compare(p_oValues.Item("OPASP").ToString(), "1") = 0 Then
                l_strSql.Append("'")
                If p_oValues.Item("CKNDE") IsNot Nothing Then
                    l_strSql.Append("<CKNDE>1</CKNDE>")
                End If
                If p_oValues.Item("CKADE") IsNot Nothing Then
                    l_strSql.Append("<CKADE>1</CKADE>")
                End If
                If p_oValues.Item("CKEDE") IsNot Nothing Then
                    l_strSql.Append("<CKEDE>1</CKEDE>")
                End If
                If p_oValues.Item("CKCDE") IsNot Nothing Then
                    l_strSql.Append("<CKCDE>1</CKCDE>")
                End If
                If p_oValues.Item("CKNCR") IsNot Nothing Then
                    l_strSql.Append("<CKNCR>1</CKNCR>")
                End If
                If p_oValues.Item("CKICR") IsNot Nothing Then
                    l_strSql.Append("<CKICR>1</CKICR>")
                End If
                If p_oValues.Item("CKACR") IsNot Nothing Then
                    l_strSql.Append("<CKACR>1</CKACR>")
                End If
                If p_oValues.Item("CKTMA") IsNot Nothing Then
                    l_strSql.Append("<CKTMA>1</CKTMA>")
                End If
                If p_oValues.Item("CKLSI") IsNot Nothing Then
                    l_strSql.Append("<CKLSI>1</CKLSI>")
                End If
                If p_oValues.Item("CKDSI") IsNot Nothing Then
                    l_strSql.Append("<CKDSI>1</CKDSI>")
                End If
                If p_oValues.Item("CKICO") IsNot Nothing Then
                    l_strSql.Append("<CKICO>1</CKICO>")
                End If
                If p_oValues.Item("CKDCO") IsNot Nothing Then
                    l_strSql.Append("<CKDCO>1</CKDCO>")
                End If
                If p_oValues.Item("CKARE") IsNot Nothing Then
                    l_strSql.Append("<CKARE>1</CKARE>")
                End If
                If p_oValues.Item("CKICM") IsNot Nothing Then
                    l_strSql.Append("<CKICM>1</CKICM>")
                End If
                l_strSql.Append("',")
            Else
                l_strSql.Append("NULL,")
            End If

            ' FVERIFPDF and VPNAME close the value list. Only the entity name is recorded; this
            ' table has no author column.
            l_strSql.Append(CLng(p_oValues.Item("OPAVP").ToString()))
            l_strSql.Append(",")
            l_strSql.Append("'")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("')")

            l_oCmd.CommandText = l_strSql.ToString()
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_strSql.Remove(0, l_strSql.Length)

            'on commit la transaction
            l_oCnx.CommitTrans()

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            Return

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30025]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30025]" & e.Message)
            End If

        Finally
            l_strSql = Nothing

        End Try

    End Sub

#End Region

#Region "OPTION SIGNATURE ELECTRONIQUE - monoCorpo"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de lister les paramétrages de signature électronique
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplListSignElect(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns one page of the entity's electronic-signature settings as <lstsignelect>, using
        ' the same ICS label and VPNAME-filtered count and data queries as the cycle list. Only
        ' identifiers and the three outcome choices are listed. Certificate paths, passwords and
        ' the signature rectangle are not part of this query.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Dim l_strFullXml As New StringBuilder("", 4096)
        Dim l_strCondition As New StringBuilder("", 1024)

        ImplListSignElect = ""

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strCondition.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTESIGNELECT LEFT OUTER JOIN ICS ON MDTESIGNELECT.IDICS = ICS.IDICS")
            'condition du nombre total d'éléments
            l_strCondition.Append(" WHERE MDTESIGNELECT.VPNAME = '")
            l_strCondition.Append(Entity_Name)
            l_strCondition.Append("'")


            l_strSQL.Append(" SELECT MDTTAB.IDICS,MDTTAB.LABEL,MDTTAB.WORKSPACE,MDTTAB.APPID,MDTTAB.SERVERID,MDTTAB.MDTEREFUSSIGNCHOICE,MDTTAB.MDTEEXPSIGNCHOICE,MDTTAB.MDTEERRSIGNCHOICE FROM (SELECT MDTESIGNELECT.IDICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS LABEL, MDTESIGNELECT.WORKSPACE, MDTESIGNELECT.APPID, MDTESIGNELECT.SERVERID, MDTESIGNELECT.MDTEREFUSSIGNCHOICE, MDTESIGNELECT.MDTEEXPSIGNCHOICE, MDTESIGNELECT.MDTEERRSIGNCHOICE FROM MDTESIGNELECT LEFT OUTER JOIN ICS ON MDTESIGNELECT.IDICS = ICS.IDICS")
            l_strSQL.Append(" WHERE MDTESIGNELECT.VPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("') MDTTAB")

            l_strSQL.Append(" ORDER BY MDTTAB.LABEL ASC ")

            'calcule la pagination
            l_strFullXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCondition.ToString, l_oCmd, ""))

            l_oCmd.CommandText = LimitSql(l_strSQL.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            l_strSQL.Remove(0, l_strSQL.Length)

            l_strFullXml.Append("<lstsignelect>")

            l_rs = l_oCmd.Execute()

            If l_rs.EOF = False Then
                While l_rs.EOF = False

                    l_strFullXml.Append("<row>")

                    l_strFullXml.Append("<id>")
                    l_strFullXml.Append(l_rs("IDICS").Value)
                    l_strFullXml.Append("</id>")

                    l_strFullXml.Append("<lab>")
                    l_strFullXml.Append(l_rs("LABEL").Value)
                    l_strFullXml.Append("</lab>")

                    ' WORKSPACE, APPID and SERVERID are free text, so they go inside CDATA. The
                    ' three choice columns are numbers and are written directly.
                    l_strFullXml.Append("<workspace><![CDATA[")
                    l_strFullXml.Append(l_rs("WORKSPACE").Value)
                    l_strFullXml.Append("]]></workspace>")

                    l_strFullXml.Append("<appid><![CDATA[")
                    l_strFullXml.Append(l_rs("APPID").Value)
                    l_strFullXml.Append("]]></appid>")

                    l_strFullXml.Append("<serverid><![CDATA[")
                    l_strFullXml.Append(l_rs("SERVERID").Value)
                    l_strFullXml.Append("]]></serverid>")

                    l_strFullXml.Append("<refussign>")
                    l_strFullXml.Append(l_rs("MDTEREFUSSIGNCHOICE").Value)
                    l_strFullXml.Append("</refussign>")

                    l_strFullXml.Append("<expsign>")
                    l_strFullXml.Append(l_rs("MDTEEXPSIGNCHOICE").Value)
                    l_strFullXml.Append("</expsign>")

                    l_strFullXml.Append("<errsign>")
                    l_strFullXml.Append(l_rs("MDTEERRSIGNCHOICE").Value)
                    l_strFullXml.Append("</errsign>")

                    l_strFullXml.Append("</row>")

                    l_rs.MoveNext()
                End While
            End If

            l_rs.Close()
            l_rs = Nothing

            l_strFullXml.Append("</lstsignelect>")

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplListSignElect = l_strFullXml.ToString


        Catch e As System.Exception

            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30026]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30026]" & e.Message)
            End If

        Finally
            l_strSQL = Nothing
            l_strCondition = Nothing

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de créer une signature électronique
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub ImplCreaSignElect(ByRef p_oValues As RequestData)

        ' Inserts one MDTESIGNELECT row for the entity, filling 26 columns in the order named at
        ' the INSERT. Text fields become NULL when missing or empty, otherwise N'' literals with
        ' quotes doubled. Numeric fields become NULL only when missing and otherwise go through
        ' CLng.
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New StringBuilder("", 4096)

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If


            l_strSql.Append("INSERT INTO MDTESIGNELECT (IDICS,WORKSPACE,APPID,SERVERID,SPARID,APPURLROOT,PSMCONNURL,CERTAUTHFILE,CERTAUTHPWD,CERTSIGNFILE,CERTSIGNPWD,MDTEREFUSSIGNCHOICE,MDTEEXPSIGNCHOICE,MDTEERRSIGNCHOICE,MAXNBRESIGN,MAXNBRESIGNORI,URLRETURN,RANAME,SIGNELECTWHERE,ACTIVESIGN,SIGNX,SIGNY,SIGNW,SIGNH,VPNAME,VUNAME) values (")

            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
                l_strSql.Append(",")
            End If

            ' The text rule: Nothing or "" stores NULL, anything else is stored as Unicode text
            ' with each ' doubled. The two certificate password fields follow the same rule and
            ' are stored as given.
            If p_oValues.Item("WORKSPACE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("WORKSPACE").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("WORKSPACE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("APPID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("APPID").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("APPID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SERVERID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SERVERID").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("SERVERID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SPARID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SPARID").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("SPARID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("APPURLROOT") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("APPURLROOT").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("APPURLROOT").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("PSMCONNURL") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("PSMCONNURL").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("PSMCONNURL").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTAUTHFILE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTAUTHFILE").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("CERTAUTHFILE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTAUTHPWD") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTAUTHPWD").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("CERTAUTHPWD").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTSIGNFILE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTSIGNFILE").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("CERTSIGNFILE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTSIGNPWD") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTSIGNPWD").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("CERTSIGNPWD").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            ' The three choice columns are plain numbers. An empty but present value would fail in
            ' CLng, since only Nothing is mapped to NULL here.
            If p_oValues.Item("MDTEREFUSSIGNCHOICE") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("MDTEREFUSSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("MDTEEXPSIGNCHOICE") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("MDTEEXPSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("MDTEERRSIGNCHOICE") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("MDTEERRSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            ' MAXNBRESIGN fills two columns, MAXNBRESIGN and MAXNBRESIGNORI, with the same number:
            ' "3" writes 3,3. A missing key writes 0,0.
            If p_oValues.Item("MAXNBRESIGN") Is Nothing Then
                l_strSql.Append("0,0,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("MAXNBRESIGN").ToString()))
                l_strSql.Append(",")
                l_strSql.Append(CLng(p_oValues.Item("MAXNBRESIGN").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("URLRETURN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("URLRETURN").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("URLRETURN").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("RANAME") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("RANAME").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("RANAME").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SIGNELECTWHERE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SIGNELECTWHERE").ToString()) Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append("N'")
                l_strSql.Append(p_oValues.Item("SIGNELECTWHERE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            ' ACTIVESIGN and the SIGNX, SIGNY, SIGNW and SIGNH rectangle values are numeric and
            ' optional. Each missing one becomes NULL.
            If p_oValues.Item("ACTIVESIGN") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("ACTIVESIGN").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNX") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("SIGNX").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNY") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("SIGNY").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNW") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("SIGNW").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNH") Is Nothing Then
                l_strSql.Append("null,")
            Else
                l_strSql.Append(CLng(p_oValues.Item("SIGNH").ToString()))
                l_strSql.Append(",")
            End If

            l_strSql.Append("'")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("','")
            l_strSql.Append(User_Name)
            l_strSql.Append("')")

            l_oCmd.CommandText = l_strSql.ToString()
            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_strSql.Remove(0, l_strSql.Length)
            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            Return

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30027]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30027]" & e.Message)
            End If

        Finally
            l_strSql = Nothing

        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de modifier un paramétrage de signature éléctronique
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplModSignElect(ByRef p_oValues As RequestData) As Boolean

        ' Rewrites every setting column of one MDTESIGNELECT row, chosen by ICS, and returns False
        ' once the update has run. A text field left out of the request clears the stored value.
        ' That includes the certificate passwords, which m_ViewSignElectMod does not send back to
        ' the form.
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        ImplModSignElect = True

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strSql.Append("UPDATE MDTESIGNELECT SET ")
            l_strSql.Append("VUNAME='")
            l_strSql.Append(User_Name)
            l_strSql.Append("',")

            ' Same text rule as the insert: empty or missing becomes NULL, otherwise Unicode text
            ' with single quotes doubled.
            If p_oValues.Item("WORKSPACE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("WORKSPACE").ToString()) Then
                l_strSql.Append("WORKSPACE=null,")
            Else
                l_strSql.Append("WORKSPACE=N'")
                l_strSql.Append(p_oValues.Item("WORKSPACE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("APPID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("APPID").ToString()) Then
                l_strSql.Append("APPID=null,")
            Else
                l_strSql.Append("APPID=N'")
                l_strSql.Append(p_oValues.Item("APPID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SERVERID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SERVERID").ToString()) Then
                l_strSql.Append("SERVERID=null,")
            Else
                l_strSql.Append("SERVERID=N'")
                l_strSql.Append(p_oValues.Item("SERVERID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SPARID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SPARID").ToString()) Then
                l_strSql.Append("SPARID=null,")
            Else
                l_strSql.Append("SPARID=N'")
                l_strSql.Append(p_oValues.Item("SPARID").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("APPURLROOT") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("APPURLROOT").ToString()) Then
                l_strSql.Append("APPURLROOT=null,")
            Else
                l_strSql.Append("APPURLROOT=N'")
                l_strSql.Append(p_oValues.Item("APPURLROOT").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("PSMCONNURL") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("PSMCONNURL").ToString()) Then
                l_strSql.Append("PSMCONNURL=null,")
            Else
                l_strSql.Append("PSMCONNURL=N'")
                l_strSql.Append(p_oValues.Item("PSMCONNURL").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTAUTHFILE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTAUTHFILE").ToString()) Then
                l_strSql.Append("CERTAUTHFILE=null,")
            Else
                l_strSql.Append("CERTAUTHFILE=N'")
                l_strSql.Append(p_oValues.Item("CERTAUTHFILE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTAUTHPWD") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTAUTHPWD").ToString()) Then
                l_strSql.Append("CERTAUTHPWD=null,")
            Else
                l_strSql.Append("CERTAUTHPWD=N'")
                l_strSql.Append(p_oValues.Item("CERTAUTHPWD").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTSIGNFILE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTSIGNFILE").ToString()) Then
                l_strSql.Append("CERTSIGNFILE=null,")
            Else
                l_strSql.Append("CERTSIGNFILE=N'")
                l_strSql.Append(p_oValues.Item("CERTSIGNFILE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("CERTSIGNPWD") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CERTSIGNPWD").ToString()) Then
                l_strSql.Append("CERTSIGNPWD=null,")
            Else
                l_strSql.Append("CERTSIGNPWD=N'")
                l_strSql.Append(p_oValues.Item("CERTSIGNPWD").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("MDTEREFUSSIGNCHOICE") Is Nothing Then
                l_strSql.Append("MDTEREFUSSIGNCHOICE=null,")
            Else
                l_strSql.Append("MDTEREFUSSIGNCHOICE=")
                l_strSql.Append(CLng(p_oValues.Item("MDTEREFUSSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("MDTEEXPSIGNCHOICE") Is Nothing Then
                l_strSql.Append("MDTEEXPSIGNCHOICE=null,")
            Else
                l_strSql.Append("MDTEEXPSIGNCHOICE=")
                l_strSql.Append(CLng(p_oValues.Item("MDTEEXPSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("MDTEERRSIGNCHOICE") Is Nothing Then
                l_strSql.Append("MDTEERRSIGNCHOICE=null,")
            Else
                l_strSql.Append("MDTEERRSIGNCHOICE=")
                l_strSql.Append(CLng(p_oValues.Item("MDTEERRSIGNCHOICE").ToString()))
                l_strSql.Append(",")
            End If

            ' Unlike the insert, an empty MAXNBRESIGN also counts as missing here. Both
            ' MAXNBRESIGN and MAXNBRESIGNORI are rewritten with the same value: "" or absent gives
            ' 0,0, "5" gives 5,5.
            If p_oValues.Item("MAXNBRESIGN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("MAXNBRESIGN").ToString()) Then
                l_strSql.Append("MAXNBRESIGN=0,MAXNBRESIGNORI=0,")
            Else
                l_strSql.Append("MAXNBRESIGN=")
                l_strSql.Append(CLng(p_oValues.Item("MAXNBRESIGN").ToString()))
                l_strSql.Append(",")
                l_strSql.Append("MAXNBRESIGNORI=")
                l_strSql.Append(CLng(p_oValues.Item("MAXNBRESIGN").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("URLRETURN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("URLRETURN").ToString()) Then
                l_strSql.Append("URLRETURN=null,")
            Else
                l_strSql.Append("URLRETURN=N'")
                l_strSql.Append(p_oValues.Item("URLRETURN").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("RANAME") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("RANAME").ToString()) Then
                l_strSql.Append("RANAME=null,")
            Else
                l_strSql.Append("RANAME=N'")
                l_strSql.Append(p_oValues.Item("RANAME").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("SIGNELECTWHERE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("SIGNELECTWHERE").ToString()) Then
                l_strSql.Append("SIGNELECTWHERE=null,")
            Else
                l_strSql.Append("SIGNELECTWHERE=N'")
                l_strSql.Append(p_oValues.Item("SIGNELECTWHERE").ToString().Replace("'", "''"))
                l_strSql.Append("',")
            End If

            If p_oValues.Item("ACTIVESIGN") Is Nothing Then
                l_strSql.Append("ACTIVESIGN=null,")
            Else
                l_strSql.Append("ACTIVESIGN=")
                l_strSql.Append(CLng(p_oValues.Item("ACTIVESIGN").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNX") Is Nothing Then
                l_strSql.Append("SIGNX=null,")
            Else
                l_strSql.Append("SIGNX=")
                l_strSql.Append(CLng(p_oValues.Item("SIGNX").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNY") Is Nothing Then
                l_strSql.Append("SIGNY=null,")
            Else
                l_strSql.Append("SIGNY=")
                l_strSql.Append(CLng(p_oValues.Item("SIGNY").ToString()))
                l_strSql.Append(",")
            End If

            If p_oValues.Item("SIGNW") Is Nothing Then
                l_strSql.Append("SIGNW=null,")
            Else
                l_strSql.Append("SIGNW=")
                l_strSql.Append(CLng(p_oValues.Item("SIGNW").ToString()))
                l_strSql.Append(",")
            End If

            ' SIGNH is the last SET item, so neither branch adds a comma before the WHERE clause.
            If p_oValues.Item("SIGNH") Is Nothing Then
                l_strSql.Append("SIGNH=null")
            Else
                l_strSql.Append("SIGNH=")
                l_strSql.Append(CLng(p_oValues.Item("SIGNH").ToString()))
            End If

            l_strSql.Append(" WHERE MDTESIGNELECT.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            ' A missing ICS targets the entity-wide row through IS NULL. A present one is
            ' converted with CLng before it enters the WHERE clause.
            If p_oValues.Item("ICS") Is Nothing Then
                l_strSql.Append(" AND MDTESIGNELECT.IDICS IS NULL")
            Else
                l_strSql.Append(" AND MDTESIGNELECT.IDICS = ")
                l_strSql.Append(CLng(p_oValues.Item("ICS").ToString()))
            End If

            l_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplModSignElect = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30028]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30028]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de supprimer une signature electronique
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplDelSignElect(ByRef p_oValues As RequestData) As Boolean

        ' Deletes electronic-signature rows of the entity by the same three modes as the other
        ' delete methods, applied to MDTESIGNELECT.IDICS. The first mode deletes only the
        ' entity-wide row. The second is one subquery-driven DELETE minus an exclusion list. The
        ' third is batched DELETEs of explicit ids inside one transaction.
        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_strFromClause As New StringBuilder("", 512)

        Dim l_strspRef_DelimBeg As String = ""
        Dim l_strspRef_DelimIns As String = ""

        Dim l_strSpRefAllMode As String = ""
        Dim l_strSpRefRaised As String = ""

        Dim l_strAggregate As New StringBuilder("", 2048)
        Dim l_strSplitArray() As String = Nothing

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Dim i, eg As Integer
        Dim l_iTransLevel As Integer = 0

        Dim l_bolAllFromList As Boolean = False


        ImplDelSignElect = True

        Try

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            l_strFromClause.Append(" AND MDTESIGNELECT.VPNAME = '")
            l_strFromClause.Append(Entity_Name)
            l_strFromClause.Append("' ")

            ' ALL "1" together with NB_REF equal to the literal µREF_= deletes only the null-IDICS
            ' row, outside any transaction.
            If Not (p_oValues.Item("ALL") Is Nothing) AndAlso Not (p_oValues.Item("NB_REF") Is Nothing) AndAlso String.Compare(p_oValues.Item("ALL").ToString(), "1") = 0 AndAlso String.Compare(p_oValues.Item("NB_REF").ToString(), "µREF_=") = 0 Then
                l_bolAllFromList = True
            End If

            If l_bolAllFromList Then

                l_strSql.Append("DELETE FROM MDTESIGNELECT WHERE MDTESIGNELECT.IDICS IS NULL ")
                l_strSql.Append(l_strFromClause.ToString())
                l_oCmd.CommandText = l_strSql.ToString()
                l_strSql.Remove(0, l_strSql.Length)

                l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            Else
                If Not (p_oValues.Item("NB_REF") Is Nothing) Then
                    l_strspRef_DelimBeg = p_oValues.Item("NB_REF").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RMV") Is Nothing) Then
                    l_strspRef_DelimIns = p_oValues.Item("NB_REF_RMV").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_ALL") Is Nothing) Then
                    l_strSpRefAllMode = p_oValues.Item("NB_REF_ALL").ToString()
                End If

                If Not (p_oValues.Item("NB_REF_RQ") Is Nothing) Then
                    l_strSpRefRaised = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
                End If
                ' A non-empty decoded NB_REF_RQ becomes a fixed select of all IDICS of the entity,
                ' which is what the ALL branch deletes from.
                If Not String.IsNullOrEmpty(l_strSpRefRaised) Then
                    l_strSpRefRaised = "SELECT IDICS FROM MDTESIGNELECT WHERE VPNAME = '" & Entity_Name & "'"
                End If

                goAsyncMode(l_strSpRefAllMode, l_strSpRefRaised, l_strspRef_DelimIns, l_strspRef_DelimBeg, l_strAggregate, l_strSplitArray, l_oCmd, "MDTESIGNELECT", "MDTESIGNELECT.IDICS", "", False)

                ' Opened after goAsyncMode. Failures before this line reach FreeDbContext with
                ' level 0.
                l_iTransLevel = l_oCnx.BeginTrans()

                ' ALL mode cannot reach the entity-wide row, since NULL never matches IN. Ids
                ' remaining in l_strAggregate are kept by the NOT IN clause.
                If String.Compare(l_strSpRefAllMode, "ALL") = 0 Then

                    If Not String.IsNullOrEmpty(l_strSpRefRaised) Then

                        l_strSql.Append("DELETE FROM MDTESIGNELECT ")
                        l_strSql.Append(" WHERE MDTESIGNELECT.IDICS in (")
                        l_strSql.Append(l_strSpRefRaised)
                        l_strSql.Append(") ")
                        l_strSql.Append(l_strFromClause.ToString())

                        If l_strAggregate.Length Then
                            l_strSql.Append(" and MDTESIGNELECT.IDICS not in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(")")
                        End If
                        l_oCmd.CommandText = l_strSql.ToString()
                        l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    ' Index 0 is skipped. Each later element yields the number after its first
                    ' '=', so "ID=15" adds 15.
                    For i = 1 To l_strSplitArray.GetLength(0) - 1
                        eg = l_strSplitArray(i).IndexOf("="c)
                        If l_strAggregate.Length = 0 Then
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        Else
                            l_strAggregate.Append(",")
                            l_strAggregate.Append(CLng(l_strSplitArray(i).Substring(eg + 1, l_strSplitArray(i).Length - 1 - eg)))
                        End If
                        ' A DELETE is sent when the id list exceeds 2500 characters or when the
                        ' last element has been added, then the list is cleared for the next
                        ' batch.
                        If l_strAggregate.Length > 2500 Or i = l_strSplitArray.GetLength(0) - 1 Then

                            l_strSql.Append("DELETE FROM MDTESIGNELECT ")
                            l_strSql.Append(" WHERE MDTESIGNELECT.IDICS in (")
                            l_strSql.Append(l_strAggregate.ToString())
                            l_strSql.Append(") ")
                            l_strSql.Append(l_strFromClause.ToString())
                            l_oCmd.CommandText = l_strSql.ToString()
                            l_strSql.Remove(0, l_strSql.Length)

                            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            l_strAggregate.Remove(0, l_strAggregate.Length)

                        End If
                    Next
                End If

                ' All batches commit together.
                l_oCnx.CommitTrans()

            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplDelSignElect = False

        Catch e As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, l_iTransLevel)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30029]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30029]" & e.Message)
            End If

        Finally
            l_strFromClause = Nothing
            l_strSql = Nothing
            l_strAggregate = Nothing

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode permet de créer ou modifier une signature electronique
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ImplViewSignElect(ByVal p_strCmd As String, ByVal p_strIdIcs As String, ByRef p_oValues As RequestData) As String

        ' Builds the XML for the signature add/edit form. It holds the paging echoes, then the
        ' <all/> flag and request echo for ADD, or the stored row for MOD, then <cmd>. CREAN is
        ' defaulted to the entity name in the caller's RequestData before the ADD echo.
        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        ImplViewSignElect = ""

        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            If IsMdtAccess(Entity_Name, l_oCmd, "MASTERMDTE") = False Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            If p_oValues.Item("CREAN") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("CREAN").ToString()) Then
                p_oValues.Item("CREAN") = Entity_Name.Trim()
            End If

            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                l_strXml.Append("<pgcur>")
                l_strXml.Append(p_oValues.Item("PG_CUR"))
                l_strXml.Append("</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                l_strXml.Append("<pgnb>")
                l_strXml.Append(p_oValues.Item("PG_NB"))
                l_strXml.Append("</pgnb>")
            End If

            If String.Compare(p_strCmd, "ADD") = 0 Then

                ' A non-zero count of the entity's null-IDICS signature rows adds <all/>, marking
                ' that the entity-wide setting already exists.
                l_oCmd.CommandText = "SELECT COUNT(*) FROM MDTESIGNELECT WHERE IDICS IS NULL AND VPNAME = '" & Entity_Name & "'"
                If CInt(l_oCmd.Execute().Fields(0).Value) <> 0 Then
                    l_strXml.Append("<all/>")
                End If

                m_ViewSignElectAdd(l_strXml, p_oValues)

                l_strXml.Append("<cmd>ADD</cmd>")

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then

                m_ViewSignElectMod(l_strXml, p_strIdIcs, l_oCmd)
                l_strXml.Append("<cmd>MOD</cmd>")
            End If

            l_oCmd = Nothing

            l_oCnx.Close()
            l_oCnx = Nothing

            ImplViewSignElect = l_strXml.ToString()

        Catch ex As System.Exception

            Dim l_rs As Recordset = Nothing
            FreeDbContext(l_rs, l_oCmd, l_oCnx, 0)

            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30030]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30030]" & ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Echoes each request key as an element named after the key, with its trimmed value inside
    ''' CDATA. A Nothing value leaves an empty CDATA.
    ''' </summary>
    Private Sub m_ViewSignElectAdd(ByRef p_strXml As StringBuilder, ByRef p_oValues As RequestData)

        Dim EnumKeys As IEnumerator

        Try
            EnumKeys = p_oValues.Keys.GetEnumerator
            While (EnumKeys.MoveNext)
                p_strXml.Append("<")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append("><![CDATA[")
                If Not (p_oValues.Item(EnumKeys.Current.ToString)) Is Nothing Then
                    p_strXml.Append(p_oValues.Item(EnumKeys.Current.ToString).ToString.Trim)
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(EnumKeys.Current.ToString)
                p_strXml.Append(">")
            End While

        Catch ex As System.Exception
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30031]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[30031]" & ex.Message)
            End If
        Finally
            EnumKeys = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads one stored signature row for the edit form and binds it with DbDataBinding. The select
    ''' leaves out CERTAUTHPWD, CERTSIGNPWD and MAXNBRESIGNORI, so those values never reach the form
    ''' XML. An empty p_strIdIcs selects the entity-wide row and adds &lt;all/&gt;. The caller's
    ''' command is reused, and only the recordset is released on failure.
    ''' </summary>
    Private Sub m_ViewSignElectMod(ByRef p_strXml As StringBuilder, ByVal p_strIdIcs As String, ByRef p_oCmd As ADODB.Command)

        Dim l_strSql As New StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing

        Try
            l_strSql.Append("SELECT MDTESIGNELECT.IDICS AS ICS,{fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS ICS_LABEL,WORKSPACE,APPID,SERVERID,SPARID,APPURLROOT,PSMCONNURL,CERTAUTHFILE,CERTSIGNFILE,MDTEREFUSSIGNCHOICE,MDTEEXPSIGNCHOICE,MDTEERRSIGNCHOICE,MAXNBRESIGN,URLRETURN,RANAME,SIGNELECTWHERE,ACTIVESIGN,SIGNX,SIGNY,SIGNW,SIGNH")
            l_strSql.Append(" FROM MDTESIGNELECT LEFT OUTER JOIN ICS ON MDTESIGNELECT.IDICS = ICS.IDICS")
            l_strSql.Append(" WHERE ")
            If String.IsNullOrEmpty(p_strIdIcs) Then
                l_strSql.Append(" MDTESIGNELECT.IDICS IS NULL ")
                p_strXml.Append("<all/>")
            Else
                l_strSql.Append(" MDTESIGNELECT.IDICS = ")
                l_strSql.Append(p_strIdIcs)
            End If


            l_strSql.Append(" AND MDTESIGNELECT.VPNAME = '")
            l_strSql.Append(Entity_Name)
            l_strSql.Append("'")

            p_oCmd.CommandText = l_strSql.ToString
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            If l_rs.EOF = False Then
                DbDataBinding(p_strXml, l_rs, False, False)
            End If

            l_rs.Close()
            l_rs = Nothing
            Return


        Catch e As System.Exception

            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If (Me.WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[30032]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30032]" & e.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Sub

#End Region

End Class
