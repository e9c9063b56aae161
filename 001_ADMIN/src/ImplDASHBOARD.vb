''' <summary>
''' Lists and rewrites which dashboards a profile can reach within the current entity.
''' ImplListAccess builds an XML fragment with three parts: a &lt;profil&gt; list of the entity's
''' profiles, a &lt;values&gt; block that echoes the caller's counters along with a Base64-encoded
''' query for the profile's dashboard ids, and an &lt;access&gt; list of that profile's current
''' dashboard rows. ImplSetAccess takes a Base64 query argument of that same form and decodes it.
''' Inside one transaction it deletes the profile's rows, passes the counters and query to
''' goAsyncMode, and inserts one row per returned entry unless the mode is ALL. Each method opens
''' its own connection by DSN, and on failure calls FreeDbContext and raises a coded COM exception.
''' </summary>
Public Class ImplDASHBOARD
    Inherits BASE

    ''' <summary>
    ''' p_strIdPrf must convert with CLng, as in "12" -&gt; 12; otherwise the conversion throws and
    ''' the catch path runs.
    ''' </summary>
    Public Function ImplListAccess(ByVal p_strIdPrf As String, _
        Optional ByVal p_strNbRef As String = "", _
        Optional ByVal p_strNbRefRmv As String = "", _
        Optional ByVal p_NbRefAll As String = "") As String
        Dim l_objBuilder As New System.Text.StringBuilder("", 4096)
        Dim l_strSQLQuery As New System.Text.StringBuilder("", 1024)
        Dim l_CnxUser As New ADODB.Connection
        Dim l_CmdUser As New ADODB.Command
        Dim l_RcdUser As ADODB.Recordset = Nothing
        Dim l_strNBrow As New System.Text.StringBuilder("", 256)

        ImplListAccess = ""
        Try
            'Initialisation de la commande
            InitCommand(l_CmdUser, True)

            'Ouvre la Connexion (par le nom du Dsn)
            l_CnxUser.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_CnxUser.Open(Dsn_Fi)

            'Init de la connexion 
            InitConnection(l_CnxUser)

            'Affecte la Connexion à la commande
            l_CmdUser.ActiveConnection = l_CnxUser

            ' Single quotes in Entity_Name are doubled so the name stays inside the SQL literal,
            ' so AB'C becomes AB''C.
            l_strSQLQuery.Append("SELECT IDPRF, PROFIL FROM PRF WHERE VPNAME = '")
            l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
            l_strSQLQuery.Append("'")
            l_CmdUser.CommandText = l_strSQLQuery.ToString
            ' The builder is emptied so the next query can reuse it; CommandText already holds its
            ' own string.
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

            l_RcdUser = l_CmdUser.Execute()
            l_objBuilder.Append("<profil>")
            If Not l_RcdUser.EOF Then
                While Not l_RcdUser.EOF
                    l_objBuilder.Append("<row>")
                    ' DbDataBinding appends the current record's fields into the builder, one
                    ' <row> per record.
                    DbDataBinding(l_objBuilder, l_RcdUser, False, False)
                    l_objBuilder.Append("</row>")
                    l_RcdUser.MoveNext()
                End While
            End If
            l_objBuilder.Append("</profil>")
            l_RcdUser.Close()
            l_RcdUser = Nothing

            'Creation du nombre de reférence (ALL)
            l_objBuilder.Append("<values>")
            ' The counters are echoed back as given; only p_NbRefAll is trimmed.
            l_objBuilder.Append("<nb_ref><![CDATA[")
            l_objBuilder.Append(p_strNbRef.ToString)
            l_objBuilder.Append("]]></nb_ref>")
            l_objBuilder.Append("<nb_ref_rmv><![CDATA[")
            l_objBuilder.Append(p_strNbRefRmv.ToString)
            l_objBuilder.Append("]]></nb_ref_rmv>")
            l_objBuilder.Append("<nb_ref_all><![CDATA[")
            l_objBuilder.Append(p_NbRefAll.Trim)
            l_objBuilder.Append("]]></nb_ref_all>")
            l_objBuilder.Append("<nb_ref_rq><![CDATA[")
            ' This query is not executed here; it is Base64-encoded into nb_ref_rq, the form
            ' ImplSetAccess decodes with Base64ToTxtEnc.
            l_strNBrow.Append("SELECT IDDASHBOARD AS NUMELMNT FROM DASHBOARDACCESS WHERE VPNAME = '")
            l_strNBrow.Append(Replace(Entity_Name, "'", "''"))
            l_strNBrow.Append("' AND IDPRF = ")
            l_strNBrow.Append(CLng(p_strIdPrf))
            l_objBuilder.Append(TxtToBase64Enc(l_strNBrow.ToString))
            l_objBuilder.Append("]]></nb_ref_rq>")
            l_objBuilder.Append("</values>")

            l_strSQLQuery.Append("SELECT IDDASHBOARD,ISDEFAULT FROM DASHBOARDACCESS WHERE VPNAME = '")
            l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
            l_strSQLQuery.Append("' AND IDPRF =")
            l_strSQLQuery.Append(CLng(p_strIdPrf))
            l_CmdUser.CommandText = l_strSQLQuery.ToString

            'Execution de la commande
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
            l_RcdUser = l_CmdUser.Execute()

            ' The attribute gets the raw p_strIdPrf text, not the CLng value, so " 12" keeps its
            ' space here while the SQL above uses 12.
            l_objBuilder.Append("<access idprf=""")
            l_objBuilder.Append(p_strIdPrf)
            l_objBuilder.Append(""">")
            If Not l_RcdUser.EOF Then
                While Not l_RcdUser.EOF
                    l_objBuilder.Append("<row>")
                    DbDataBinding(l_objBuilder, l_RcdUser, False, False)
                    l_objBuilder.Append("</row>")
                    l_RcdUser.MoveNext()
                End While
            End If
            l_objBuilder.Append("</access>")
            l_RcdUser.Close()
            l_RcdUser = Nothing

            'fermeture de la commande 
            l_CmdUser = Nothing

            'Fermeture de connexion 
            l_CnxUser.Close()
            l_CnxUser = Nothing

            ' The XML is returned only if every step succeeded; the function starts out returning
            ' an empty string.
            ImplListAccess = l_objBuilder.ToString

        Catch l_Exception As Exception
            Dim l_RcdRef As ADODB.Recordset = Nothing
            ' 0 is passed as the transaction id because ImplListAccess opens no transaction.
            FreeDbContext(l_RcdRef, l_CmdUser, l_CnxUser, 0)
            ' WriteStackTrace is shared state: the first failure puts the stack trace inside an
            ' XML comment and sets the flag, so later failures send only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(" [ 50200 ] " + l_Exception.Message + "<!--" + l_Exception.StackTrace + "-->")
            Else
                RaiseComException(" [ 50200 ] " + l_Exception.Message)
            End If

        Finally
            l_strSQLQuery = Nothing
            l_strNBrow = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the dashboard access rows of one profile. p_strIdDefault marks which inserted
    ''' dashboard gets ISDEFAULT = 1.
    ''' </summary>
    Public Sub ImplSetAccess(ByVal p_strIdPrf As String, ByVal p_strIdDefault As String, ByVal p_strNbRef As String, _
        ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strNbRefRq As String)
        Dim l_CnxUser As New ADODB.Connection
        Dim l_CmdUser As New ADODB.Command
        Dim l_strSQLQuery As New System.Text.StringBuilder("", 256)
        Dim l_strTmp As New System.Text.StringBuilder("", 3072)
        Dim l_strResult() As String = Nothing
        Dim i, index As Integer
        Dim TransID As Integer
        Dim l_strKey As String = Nothing

        Try
            'Initialisation de la commande
            InitCommand(l_CmdUser, True)

            'Ouvre la Connexion (par le nom du Dsn)
            l_CnxUser.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_CnxUser.Open(Dsn_Fi)

            'Init de la connexion 
            InitConnection(l_CnxUser)

            'Affecte la Connexion à la commande
            l_CmdUser.ActiveConnection = l_CnxUser

            ' TransID stays 0 until BeginTrans returns, and the catch path hands it to
            ' FreeDbContext.
            TransID = l_CnxUser.BeginTrans()
            ' The delete runs first, so the inserts below form the profile's complete access set.
            l_strSQLQuery.Append("DELETE FROM DASHBOARDACCESS WHERE VPNAME = '")
            l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
            l_strSQLQuery.Append("' AND IDPRF =")
            l_strSQLQuery.Append(CLng(p_strIdPrf))
            l_CmdUser.CommandText = l_strSQLQuery.ToString
            l_CmdUser.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

            ' Nothing arguments become empty strings before they are decoded and passed on.
            If p_strNbRef Is Nothing Then p_strNbRef = ""
            If p_strNbRefRmv Is Nothing Then p_strNbRefRmv = ""
            If p_strNbRefAll Is Nothing Then p_strNbRefAll = ""
            If p_strNbRefRq Is Nothing Then p_strNbRefRq = ""

            p_strNbRefRq = Base64ToTxtEnc(p_strNbRefRq)

            ' l_strResult is read in the Else branch below, so that branch depends on this call
            ' leaving it populated.
            goAsyncMode(p_strNbRefAll, p_strNbRefRq, p_strNbRefRmv, p_strNbRef, _
                l_strTmp, l_strResult, l_CmdUser, "DASHBOARDACCESS", "DASHBOARDACCESS.IDDASHBOARD", "'", False)

            ' This is a case-sensitive comparison, so only the exact text ALL takes this branch,
            ' and in that branch no insert runs in this method.
            If String.Compare(p_strNbRefAll, "ALL") = 0 Then
                If Not String.IsNullOrEmpty(p_strNbRefRq) Then
                End If
            Else
                ' Element 0 is skipped. Each later entry is text of the form key=value, and the
                ' part after the first '=' is the dashboard id: for "x=42", index is 1 and
                ' Substring(2, 2) gives "42".
                For i = 1 To l_strResult.GetLength(0) - 1
                    index = l_strResult(i).IndexOf("="c)
                    l_strKey = l_strResult(i).Substring(index + 1, l_strResult(i).Length - 1 - index)
                    l_strSQLQuery.Append("INSERT INTO DASHBOARDACCESS (VPNAME, IDPRF, IDDASHBOARD, ISDEFAULT) VALUES ('")
                    l_strSQLQuery.Append(Replace(Entity_Name, "'", "''"))
                    l_strSQLQuery.Append("',")
                    l_strSQLQuery.Append(CLng(p_strIdPrf))
                    l_strSQLQuery.Append(",")
                    l_strSQLQuery.Append(CLng(l_strKey))
                    l_strSQLQuery.Append(",")
                    ' The default flag is a textual match, so p_strIdDefault "042" against key
                    ' "42" gives 0 even though CLng sees the same number.
                    l_strSQLQuery.Append(If(String.Compare(p_strIdDefault, l_strKey) <> 0, 0, 1))
                    l_strSQLQuery.Append(")")
                    l_CmdUser.CommandText = l_strSQLQuery.ToString
                    l_CmdUser.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                Next
            End If
            ' The commit comes only after the delete and every insert have succeeded.
            l_CnxUser.CommitTrans()

            'fermeture de la commande 
            l_CmdUser = Nothing

            'Fermeture de connexion 
            l_CnxUser.Close()
            l_CnxUser = Nothing

            l_strSQLQuery = Nothing
            Return

        Catch l_Exception As Exception
            Dim l_RcdRef As ADODB.Recordset = Nothing
            FreeDbContext(l_RcdRef, l_CmdUser, l_CnxUser, TransID)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(" [ 50201 ] " + l_Exception.Message + "<!--" + l_Exception.StackTrace + "-->")
            Else
                RaiseComException(" [ 50201 ] " + l_Exception.Message)
            End If
        Finally
            l_strKey = Nothing
            l_strSQLQuery = Nothing
        End Try
    End Sub
End Class
