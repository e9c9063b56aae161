''' <summary>
''' Reads and rewrites the per-entity view options stored in OPTVIEWLIST. ImplViewOptViewLst returns
''' each row as XML, with the service and list number as attributes and the dirty-read and
''' only-search flags as child elements. ImplSaveOptViewLst replaces all of the entity's rows in one
''' transaction with a fixed grid: lists 1–4 of PAYEFR and lists 1–3 of MANDATFR. Each flag is set
''' from whether the request holds a key named after the service, list and flag. Failures go through
''' FreeDbContext and raise codes 51000 or 51001, with the stack trace included only while
''' WriteStackTrace is unset.
''' </summary>
Public Class ImplOPTVIEWLIST
    Inherits BASE

    Public Function ImplViewOptViewLst() As String
        Dim l_strSQLQuery As New System.Text.StringBuilder("", 1024)
        Dim l_RcdSet As ADODB.Recordset = Nothing
        Dim l_CnxDB As New ADODB.Connection
        Dim l_CmdDB As New ADODB.Command
        Dim l_objBuilder As New System.Text.StringBuilder("", 4096)

        ImplViewOptViewLst = ""
        Try
            'Init de Command
            InitCommand(l_CmdDB, True)

            'Ouvre la Connexion (par le nom du DSN)
            l_CnxDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_CnxDB.Open(Dsn_Fi)

            'Init de la connexion 
            InitConnection(l_CnxDB)

            'Affecte la Connexion à la commande
            l_CmdDB.ActiveConnection = l_CnxDB

            l_objBuilder.Append("<optview>")
            l_strSQLQuery.Append("SELECT SERVICE, LIST, DIRTYREAD, ONLYSEARCH FROM OPTVIEWLIST WHERE VPNAME = '")
            l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
            l_strSQLQuery.Append("'")
            l_CmdDB.CommandText = l_strSQLQuery.ToString
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
            l_RcdSet = l_CmdDB.Execute()
            While Not l_RcdSet.EOF
                ' SERVICE is trimmed of padding, while LIST is written as stored; a PAYEFR row
                ' with list 2 gives <row svc="PAYEFR" lst="2">.
                l_objBuilder.AppendFormat("<row svc=""{0}"" lst=""{1}"">", _
                        l_RcdSet.Fields("SERVICE").Value.ToString.Trim(), _
                        l_RcdSet.Fields("LIST").Value)
                l_objBuilder.Append("<dtread>")
                ' The flag values are appended as read; rows written by ImplSaveOptViewLst hold 0
                ' or 1.
                l_objBuilder.Append(l_RcdSet.Fields("DIRTYREAD").Value)
                l_objBuilder.Append("</dtread>")
                l_objBuilder.Append("<osearch>")
                l_objBuilder.Append(l_RcdSet.Fields("ONLYSEARCH").Value)
                l_objBuilder.Append("</osearch>")
                l_objBuilder.Append("</row>")
                l_RcdSet.MoveNext()
            End While
            l_RcdSet.Close()
            l_RcdSet = Nothing
            ' With no rows for the entity, the result is just <optview></optview>.
            l_objBuilder.Append("</optview>")

            'fermeture de la commande 
            l_CmdDB = Nothing

            'Fermeture de connexion 
            l_CnxDB.Close()

            'libere l'object de connexion
            l_CnxDB = Nothing

            'Valeur de retour de la fonction
            Return l_objBuilder.ToString

        Catch ex As Exception
            ' The recordset is passed too, because a failure inside the loop leaves it open.
            FreeDbContext(l_RcdSet, l_CmdDB, l_CnxDB, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[51000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[51000]" & ex.Message)
            End If
        Finally
            l_strSQLQuery = Nothing
            ' Finally runs after the Return value has been computed, so clearing the builder does
            ' not affect the returned string.
            l_objBuilder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Flags are read from p_oValues only by key presence; the method does not modify it.
    ''' </summary>
    Public Sub ImplSaveOptViewLst(ByRef p_oValues As REQUESTDATA)
        Dim l_CnxDB As ADODB.Connection
        Dim l_CmdDB As ADODB.Command
        Dim l_strSQL As New System.Text.StringBuilder("", 4096)
        Dim TransID As Integer

        TransID = 0
        Try
            l_CnxDB = New ADODB.Connection
            l_CmdDB = New ADODB.Command

            'Ouvre la Connexion (par le nom du DSN)
            l_CnxDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_CnxDB.Open(Dsn_Fi)

            'Init de la connexion 
            InitConnection(l_CnxDB)

            'Affecte la Connexion à la commande
            l_CmdDB.ActiveConnection = l_CnxDB

            'Transaction Start
            TransID = l_CnxDB.BeginTrans()

            ' All of the entity's rows are removed first, so the entity ends up with exactly the
            ' seven rows inserted below.
            l_strSQL.Append("DELETE FROM OPTVIEWLIST WHERE VPNAME = '")
            l_strSQL.Append(Replace(Entity_Name, "'", "''"))
            l_strSQL.Append("'")
            l_CmdDB.CommandText = l_strSQL.ToString
            l_CmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQL.Remove(0, l_strSQL.Length)

            Dim i As Integer

            ' A key only has to be present, not hold any particular value: a request with
            ' PAYEFR_3_DREAD but without PAYEFR_3_OSEARCH inserts ('PAYEFR',3,1,0,entity).
            For i = 1 To 4
                l_strSQL.Append("INSERT INTO OPTVIEWLIST (SERVICE, LIST, DIRTYREAD, ONLYSEARCH, VPNAME) VALUES (")
                l_strSQL.AppendFormat("'PAYEFR',{0},{1},{2},'{3}')", _
                                        i, _
                                        If(p_oValues.Item("PAYEFR_" & i.ToString & "_DREAD") Is Nothing, 0, 1), _
                                        If(p_oValues.Item("PAYEFR_" & i.ToString & "_OSEARCH") Is Nothing, 0, 1), _
                                        Replace(Entity_Name, "'", "''"))
                l_CmdDB.CommandText = l_strSQL.ToString
                l_CmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_strSQL.Remove(0, l_strSQL.Length)
            Next

            ' MANDATFR uses only lists 1 to 3, with the same key pattern, for example
            ' MANDATFR_2_OSEARCH.
            For i = 1 To 3
                l_strSQL.Append("INSERT INTO OPTVIEWLIST (SERVICE, LIST, DIRTYREAD, ONLYSEARCH, VPNAME) VALUES (")
                l_strSQL.AppendFormat("'MANDATFR',{0},{1},{2},'{3}')", _
                                        i, _
                                        If(p_oValues.Item("MANDATFR_" & i.ToString & "_DREAD") Is Nothing, 0, 1), _
                                        If(p_oValues.Item("MANDATFR_" & i.ToString & "_OSEARCH") Is Nothing, 0, 1), _
                                        Replace(Entity_Name, "'", "''"))
                l_CmdDB.CommandText = l_strSQL.ToString
                l_CmdDB.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_strSQL.Remove(0, l_strSQL.Length)
            Next

            'Commit La transaction
            l_CnxDB.CommitTrans()

            'fermeture de la commande 
            l_CmdDB = Nothing

            'Fermeture de connexion 
            l_CnxDB.Close()

            'libere l'object de connexion
            l_CnxDB = Nothing

        Catch ex As Exception
            Dim l_RcdRef As ADODB.Recordset = Nothing
            ' If any insert fails, the open TransID is handed over here along with the command and
            ' connection.
            FreeDbContext(l_RcdRef, l_CmdDB, l_CnxDB, TransID)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[51001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[51001]" & ex.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Sub
End Class
