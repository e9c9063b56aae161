Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Builds the XML fragments and runs the SQL behind the contract-access screens. It lists contracts
''' with a per-user access flag and saves that flag in WMRIGHTUSER or AFRIGHTUSER. It also lists
''' EBICS contracts, fills selection menus, and drives certificate calls on a SERVERCOMLib.Ebics
''' object. Every public method opens its own ADODB connection on Dsn_Fi and closes it on success,
''' while helpers work on the caller's command. Visibility depends on Entity_Name: the $AA$ context
''' queries tables directly, and any other context goes through m_AddCloison or an entity filter.
''' </summary>
Public Class ImplWMSECURITY
    Inherits WEBMONITOR.BASE

    <DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)> Private Shared Function GetThreadLocale() As Integer
    End Function
    ''' <summary>
    ''' Imported with the C calling convention from licence.dll. The field initializer below calls
    ''' it once as each object is constructed. The resulting flag, alone or combined with
    ''' Entity_Type = 2, switches queries from user-based WMRIGHTUSER visibility to visibility by
    ''' context entity and the entities attached to it.
    ''' </summary>
    <DllImport("licence.dll", EntryPoint:="IsSbo1000", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function IsSbo1000() As Boolean
    End Function

    '20090707 Failles securite
    Private b1000Compatibility As Boolean = IsSbo1000()

    '********************************************************************************
    ' Reconstruit une liste d identifiants numeriques separes par des virgules
    '********************************************************************************
    Private Shared Function m_IdList(ByVal p_strList As String) As String
        ' Rewrites a comma-separated list as canonical decimal text, so that only integers reach
        ' the IN (...) clauses of ImplSetContractAccess and ImplSetContractAccessAFrd. Each piece
        ' is trimmed, parsed as a Long with invariant culture, then written back without padding
        ' or spaces, and duplicates and order are kept. Example: " 12, 007 ,-3" gives "12,7,-3".
        ' An empty list, a trailing comma such as "4,5,", or any non-integer piece throws
        ' ArgumentException("REFLIST"). A Nothing list fails on Split.
        Dim p_oIds As New System.Collections.Generic.List(Of String)
        For Each p_strId As String In p_strList.Split(","c)
            Dim p_lId As Long
            ' NumberStyles.Integer allows surrounding whitespace and a leading sign but no
            ' thousands separator or decimal point. So "1,000" has already been split into "1" and
            ' "000" (giving "1,0"), and "1.5" fails. A value outside the Long range fails the
            ' parse rather than overflowing.
            If Not Long.TryParse(p_strId.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, p_lId) Then
                Throw New ArgumentException("REFLIST")
            End If
            ' Formatting back with invariant culture means the text placed in SQL is exactly the
            ' parsed number; for example "+042" becomes "42".
            p_oIds.Add(p_lId.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", p_oIds)
    End Function

    '********************************************************************************
    ' Indique si un identifiant numerique figure tel quel dans une liste
    '********************************************************************************
    Private Shared Function m_HasId(ByVal p_strList As String, ByVal p_strId As String) As Boolean
        ' Splits the list on every run of non-digit characters and looks for an exact string
        ' match, so parentheses, commas or spaces all work as delimiters. With "(12)(345)" the
        ' pieces are "", "12", "345", "", so "345" matches while "34" and "3" do not. Matching is
        ' textual, so "012" does not match "12". A leading or trailing delimiter yields an empty
        ' piece, so an empty id matches such a list. A Nothing list makes Regex.Split throw.
        Return Array.IndexOf(System.Text.RegularExpressions.Regex.Split(p_strList, "[^0-9]+"), p_strId) >= 0
    End Function

    ''' <summary>
    ''' For the EBICS_T data type with no model id, fills three outputs in step. It writes XML
    ''' &lt;item&gt; elements for the six listable fields (ids 5000 to 5005) into p_strXml, a map of
    ''' thirteen sortable field names to ids (5000 to 5012) into p_objField, and the qualified
    ''' select list into p_strField. Any other type, or a model id that is not Nothing, leaves all
    ''' three untouched. The hashtable is filled with Add, so a second call on the same table throws
    ''' on duplicate keys; ImplLstContractEbicsT passes a fresh table each call.
    ''' </summary>
    Private Sub m_GetField(ByRef p_objField As Hashtable, ByVal p_strDataType As String, ByVal p_strIdModel As String, ByRef p_strXml As System.Text.StringBuilder, ByRef p_strField As System.Text.StringBuilder)
            ' String.Compare here is case-sensitive, so "ebics_t" produces nothing.
            If (String.Compare(p_strDataType, "EBICS_T") = 0 AndAlso p_strIdModel Is Nothing) Then
            p_strXml.Append("<item n=""LIBELLE"" i=""5000""/>")
            p_strXml.Append("<item n=""VPNAME"" i=""5001""/>")
            p_strXml.Append("<item n=""VXNAME"" i=""5002""/>")
            p_strXml.Append("<item n=""VCNAME"" i=""5003""/>")
            p_strXml.Append("<item n=""STATE"" i=""5004""/>")
            p_strXml.Append("<item n=""INITDATE"" i=""5005""/>")

            p_objField.Add("LIBELLE", "5000")
            p_objField.Add("VPNAME", "5001")
            p_objField.Add("VXNAME", "5002")
            p_objField.Add("VCNAME", "5003")
            p_objField.Add("STATE", "5004")
            p_objField.Add("INITDATE", "5005")

            ' Ids 5006 to 5012 exist only in the map, not in the <item> list. They can be used as
            ' a sort id without being announced in <lstfield>.
            p_objField.Add("HOSTID", "5006")
            p_objField.Add("PARTNERID", "5007")
            p_objField.Add("USERID", "5008")
            p_objField.Add("USERNAME", "5009")
            p_objField.Add("NORME", "5010")
            p_objField.Add("ALIAS", "5011")
            p_objField.Add("OPPOSITION_SERVICE", "5012")

            ' Column order here becomes the select order in ImplLstContractEbicsT, and so the
            ' order of the recordset fields handed to DbDataBinding. Every entry except the last
            ' ends with a comma. ImplLstContractEbicsT searches for the text
            ' "EBICSUSERS_DEM.NAME," to tell which table a sort key belongs to, so an
            ' EBICSUSERS_DEM column placed last without a comma would be sorted as EBICSMD.
            p_strField.Append("EBICSMD.LIBELLE,")
            p_strField.Append("EBICSMD.VPNAME,")
            p_strField.Append("EBICSMD.VXNAME,")
            p_strField.Append("EBICSMD.VCNAME,")
            p_strField.Append("EBICSUSERS_DEM.STATE,")
            p_strField.Append("EBICSUSERS_DEM.INITDATE,")

            p_strField.Append("EBICSUSERS_DEM.HOSTID,")
            p_strField.Append("EBICSUSERS_DEM.PARTNERID,")
            p_strField.Append("EBICSUSERS_DEM.USERID,")
            p_strField.Append("EBICSUSERS_DEM.USERNAME,")
            p_strField.Append("EBICSUSERS_DEM.NORME,")
            p_strField.Append("EBICSUSERS_DEM.ALIAS,")
            ' No trailing comma here, because the list is pasted straight between "select" and "
            ' from". OPPOSITION_SERVICE belongs to EBICSMD, which is also the fallback table in
            ' the sort lookup, so the missing comma does not change its ORDER BY.
            p_strField.Append("EBICSMD.OPPOSITION_SERVICE")
        End If
    End Sub

    '********************************************************************************
    ' Retourne un objet XML listant les entities par rapport au contexte ($AA$
    ' ou partenaire de facturation. Ces entites proviennent de la table 
    ' ENTITE et WMRIGHTENTITY (elles doivent avoir un contrat de supervision)
    '********************************************************************************
    Private Function m_LstEnt(ByRef p_oCmd As ADODB.Command) As String

        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oXmlResp As New System.Text.StringBuilder("", 4096)
        Dim p_strSQL As New System.Text.StringBuilder("", 1024)
        Dim p_oRds As ADODB.Recordset = Nothing

        ' Builds a <lstent> list of entity VPNAME/NOM pairs ordered by NOM, on the caller's
        ' command, so no connection is opened here. Only two contexts produce a list: $AA$, and
        ' the flagged context with Entity_Type 2. Any other context returns an empty string, so
        ' the caller's response has no <lstent> element at all.
        m_LstEnt = ""

        Try

            '---------------------------------------------------------------------------
            ' Requete SQL de selection des entites
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                ' In the $AA$ context, every entity whose TYPE_PARTENAIRE is 2, 3 or 4 is listed,
                ' with no further restriction.
                p_strSQL.Append("SELECT VPNAME,NOM FROM ENTITE WHERE TYPE_PARTENAIRE IN (2,3,4) ORDER BY NOM ASC")
            ElseIf b1000Compatibility And Entity_Type = 2 Then
                ' VPNAME equal to the entity or ATTACH_ENTITY equal to the entity: the entity
                ' itself plus each entity that names it directly as its attachment, one level
                ' deep. Entity_Name is pasted between quotes as the base class holds it.
                p_strSQL.Append("SELECT VPNAME,NOM FROM ENTITE WHERE TYPE_PARTENAIRE IN (2,3,4) AND (VPNAME='")
                p_strSQL.Append(Entity_Name)
                p_strSQL.Append("' OR ATTACH_ENTITY='")
                p_strSQL.Append(Entity_Name)
                p_strSQL.Append("') ORDER BY NOM ASC")
            Else
                ' Returns before touching the command, so p_oCmd.CommandText keeps whatever the
                ' caller last set.
                m_LstEnt = ""
                Exit Function
            End If

            ' The caller's command is reused, and the CommandText set here stays on it after
            ' return. ImplLstContractAccess therefore assigns its own CommandText again before
            ' each later Execute.
            p_oCmd.CommandText = p_strSQL.ToString()
            p_oRds = p_oCmd.Execute
            ' The output shape is <lstent><row><vpname>…</vpname><nom>…</nom></row>…</lstent>. An
            ' empty result still yields <lstent></lstent>, unlike the early return above.
            p_oXmlResp.Append("<lstent>")

            '---------------------------------------------------------------------------
            ' Construction du flux XML en sortie de methode
            '---------------------------------------------------------------------------
            While Not p_oRds.EOF
                p_oXmlResp.Append("<row>")
                p_oXmlResp.Append("<vpname><![CDATA[")
                ' Field values are appended as objects. A DBNull value converts to empty text, so
                ' a null name gives an empty CDATA section rather than an error.
                p_oXmlResp.Append(p_oRds.Fields("VPNAME").Value)
                p_oXmlResp.Append("]]></vpname>")
                p_oXmlResp.Append("<nom><![CDATA[")
                p_oXmlResp.Append(p_oRds.Fields("NOM").Value)
                p_oXmlResp.Append("]]></nom>")
                p_oXmlResp.Append("</row>")
                p_oRds.MoveNext()
            End While
            p_oXmlResp.Append("</lstent>")
            p_oRds.Close()
            p_oRds = Nothing

            m_LstEnt = p_oXmlResp.ToString()

        Catch p_oErr As Exception

            'on sauve une eventuelle erreur de connexion a la base
            Dim p_oCmd1 As ADODB.Command = Nothing
            ' The command and connection are passed as Nothing because both belong to the caller,
            ' which frees them in its own error path. Only this method's recordset is handed to
            ' FreeDbContext, with txID 0 because no transaction is started here.
            Dim p_oCnx1 As ADODB.Connection = Nothing

            FreeDbContext(p_oRds, p_oCmd1, p_oCnx1, 0)

            ' WriteStackTrace makes the stack trace appear once. The first raise sets the flag and
            ' adds the trace inside an XML comment after the message. A raise made while the flag
            ' is still set, such as the caller's catch for the same failure, carries only the code
            ' and the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[27013]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27013]" & p_oErr.Message)
            End If

        Finally
            p_strSQL = Nothing
        End Try
    End Function
    '********************************************************************************
    ' Retourne un objet XML listant les utilisateurs en fonction du partenaire
    '********************************************************************************
    Private Function m_LstUsr(ByVal p_strVpName As String, ByRef p_oCmd As ADODB.Command) As String

        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oXmlResp As New System.Text.StringBuilder("", 4096)
        ' Builds a <lstusr> list from UTILS of the users of one VP name, ordered by last name then
        ' first name, on the caller's command. The query filters on VPNAME alone. The name is
        ' pasted between quotes unchanged, so callers double any single quote first, as
        ' ImplLstContractAccess does for a supplied p_strVpName. Each <row> has <vuname>, <nom>
        ' and <prenom> CDATA children, and the list is present but empty when the VP name has no
        ' users.
        Dim p_strSQL As New System.Text.StringBuilder("", 1024)
        Dim p_oRds As ADODB.Recordset = Nothing

        m_LstUsr = ""

        Try

            '---------------------------------------------------------------------------
            ' Requete SQL de selection des utilisateurs par rapport au partenaire
            ' et uniquement s ils sont relies a la lice
            '---------------------------------------------------------------------------
            p_strSQL.Append("SELECT VUNAME,NOM_UTIL,PRENOM_UTIL FROM UTILS WHERE VPNAME='")
            p_strSQL.Append(p_strVpName)
            p_strSQL.Append("' ORDER BY NOM_UTIL ASC, PRENOM_UTIL ASC")

            p_oCmd.CommandText = p_strSQL.ToString()
            p_oRds = p_oCmd.Execute
            p_oXmlResp.Append("<lstusr>")

            '---------------------------------------------------------------------------
            ' Construction du flux XML en sortie de methode
            '---------------------------------------------------------------------------
            While Not p_oRds.EOF
                p_oXmlResp.Append("<row>")
                p_oXmlResp.Append("<vuname><![CDATA[")
                p_oXmlResp.Append(p_oRds.Fields("VUNAME").Value)
                p_oXmlResp.Append("]]></vuname>")
                p_oXmlResp.Append("<nom><![CDATA[")
                p_oXmlResp.Append(p_oRds.Fields("NOM_UTIL").Value)
                p_oXmlResp.Append("]]></nom>")
                p_oXmlResp.Append("<prenom><![CDATA[")
                p_oXmlResp.Append(p_oRds.Fields("PRENOM_UTIL").Value)
                p_oXmlResp.Append("]]></prenom>")
                p_oXmlResp.Append("</row>")
                p_oRds.MoveNext()
            End While
            p_oXmlResp.Append("</lstusr>")
            p_oRds.Close()
            p_oRds = Nothing

            m_LstUsr = p_oXmlResp.ToString()

        Catch p_oErr As Exception

            'on sauve une eventuelle erreur de connexion a la base
            Dim p_oCmd1 As ADODB.Command = Nothing
            ' Same release pattern as m_LstEnt: only the local recordset is freed, and the caller
            ' keeps its command and connection. Errors here carry code [27002].
            Dim p_oCnx1 As ADODB.Connection = Nothing

            FreeDbContext(p_oRds, p_oCmd1, p_oCnx1, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[27002]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27002]" & p_oErr.Message)
            End If

        Finally
            p_strSQL = Nothing
        End Try
    End Function

    '********************************************************************************
    ' Retourne un objet XML listant les contrats en fonction du partenaire de facturation 
    ' et de l utilisateur de la lice
    '********************************************************************************
    Public Function ImplLstContractAccess(ByVal p_strVpName As String, ByVal p_strVuName As String, _
                    ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, _
                    Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", _
                    Optional ByVal p_strVisitPage As String = "") As String


        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oXmlResp As New System.Text.StringBuilder("", 1024)
        ' Returns the contract-access screen for one user as XML fragments in a fixed order. First
        ' come <lstent> from m_LstEnt and <lstusr> for the chosen VP name. Next is a <values>
        ' block echoing the client's selection state plus the encoded selection query, then the
        ' pagination text. Last is <cont>, with one <row> per contract of the page and the page's
        ' <reflist>. Contracts are the WMRIGHTENTITY rows whose WMVPNAME is the chosen entity,
        ' each flagged with whether WMRIGHTUSER links it to p_strVuName.
        Dim p_strSqlCount As New System.Text.StringBuilder("", 256)
        Dim p_strSql As New System.Text.StringBuilder("", 256)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        '---------------------------------------------------------------------------
        ' Variables pour la réaction en chaine
        '---------------------------------------------------------------------------
        Dim p_oVAlues As System.Array = Nothing
        ' Row index into the GetRows array; it walks the second dimension, which holds the
        ' records.
        Dim r As Integer
        Dim p_strsql_SvcCat As New System.Text.StringBuilder("", 256)
        Dim p_strListval As New System.Text.StringBuilder("", 1024)
        ' Starts as the context entity and is replaced by a supplied p_strVpName with its quotes
        ' doubled. It then scopes the user list and all three WMRIGHTENTITY queries, while
        ' m_LstEnt keeps reading Entity_Name.
        Dim p_strEntityFinal As String = Entity_Name

        ImplLstContractAccess = ""

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            ' Cursor location is set on the connection before Open, so recordsets returned through
            ' it are client-side. The list query below uses Move and GetRows on such a recordset
            ' over the whole ordered result.
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Mise ? jour des combo d entit? de facturation, d utlisateur enregistr? 
            ' dans le contexte de la lice et de l utilisateur relie a une liste de contrats
            '---------------------------------------------------------------------------

            'attention remplace l entite du contexte de la lice par la nouvelle entite
            If Not String.IsNullOrEmpty(p_strVpName) Then
                ' An empty or Nothing p_strVpName keeps the context entity. Example: a VP name
                ' AB'C is stored as AB''C, which SQL reads back as AB'C inside the quotes.
                p_strEntityFinal = Replace(p_strVpName, "'", "''")
            End If

            ' Both lists are built first on the shared command. Each one sets CommandText and
            ' executes, so they run before the list query text is assigned further down.
            p_oXmlResp.Append(m_LstEnt(p_oCmd))
            p_oXmlResp.Append(m_LstUsr(p_strEntityFinal, p_oCmd))

            ' Quotes are doubled once here. The escaped value is reused in the count query, the
            ' list query and the encoded selection query, so it must not be escaped again.
            p_strVuName = Replace(p_strVuName, "'", "''")

            '---------------------------------------------------------------------------
            ' Construction de la premiere requete SQL (compter le nbre d'elements)
            '---------------------------------------------------------------------------
            p_strSqlCount.Append(" select COUNT(*) AS NUMELMNT from WMRIGHTENTITY LEFT OUTER JOIN WMRIGHTUSER ON WMRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSqlCount.Append(p_strVuName)
            p_strSqlCount.Append("' where ")
            p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strSqlCount.Append(p_strEntityFinal)
            p_strSqlCount.Append("'")

            '---------------------------------------------------------------------------
            ' Construction de la deuxieme requete SQL (extraction des valeurs)
            '---------------------------------------------------------------------------
            p_strSql.Append(" select WMRIGHTENTITY.WMREID,WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.VCNAME,ICAPI_CNT.LIBELLE,WMRIGHTENTITY.PROTOCOLE,WMRIGHTENTITY.CONTRACTMODE, CASE WHEN WMRIGHTUSER.WMREID IS NULL THEN 0 ELSE 1 END AS ACC from WMRIGHTENTITY ")
            ' ICAPI_CNT supplies only the LIBELLE label. The outer join keeps contracts without a
            ' label, whose LIBELLE is then null and printed empty. Both VCNAME sides are cast to
            ' CHAR(8), so they compare as fixed-width eight-character text whatever their column
            ' types.
            p_strSql.Append(" LEFT OUTER JOIN ICAPI_CNT ON ICAPI_CNT.VPNAME = WMRIGHTENTITY.VPNAME AND ICAPI_CNT.VXNAME = WMRIGHTENTITY.VXNAME AND CAST(ICAPI_CNT.VCNAME AS CHAR(8)) = CAST(WMRIGHTENTITY.VCNAME AS CHAR(8)) AND ICAPI_CNT.PROTOCOLE = WMRIGHTENTITY.PROTOCOLE ")
            p_strSql.Append(" LEFT OUTER JOIN WMRIGHTUSER ON WMRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSql.Append(p_strVuName)
            p_strSql.Append("' where ")
            p_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strSql.Append(p_strEntityFinal)
            p_strSql.Append("'")
            ' The ORDER BY fixes the sequence that Move skips through. Page n of one call and page
            ' n of the next then refer to the same contracts, as long as the data has not changed.
            p_strSql.Append(" ORDER BY WMRIGHTENTITY.VPNAME ASC,WMRIGHTENTITY.VXNAME ASC,WMRIGHTENTITY.VCNAME ASC,WMRIGHTENTITY.PROTOCOLE ASC")

            '----------------------------------------------------------------------
            ' reaction en chaine
            '-----------------------------------------------------------------------
            p_oXmlResp.Append("<values>")
            p_oXmlResp.Append("<nb_ref><![CDATA[")
            p_oXmlResp.Append(p_strNbRef)
            p_oXmlResp.Append("]]></nb_ref>")
            p_oXmlResp.Append("<nb_ref_rmv><![CDATA[")
            p_oXmlResp.Append(p_strNbRefRmv)
            p_oXmlResp.Append("]]></nb_ref_rmv>")
            p_oXmlResp.Append("<nb_ref_all><![CDATA[")
            ' Trim is called on the value, so an explicit Nothing for p_NbRefAll throws here and
            ' the call ends in the [27001] path. The optional default is an empty string.
            p_oXmlResp.Append(p_NbRefAll.Trim())
            p_oXmlResp.Append("]]></nb_ref_all>")
            p_oXmlResp.Append("<nb_ref_rq><![CDATA[")
            ' nb_ref_rq carries a SELECT of WMREID with the same join and filter as the count
            ' query, converted by TxtToBase64Enc. ImplSetContractAccess decodes NB_REF_RQ with
            ' Base64ToTxtEnc and passes it to goAsyncMode. A non-empty decoded text is one of the
            ' two conditions for its page-level branch.
            p_strsql_SvcCat.Append("select WMRIGHTENTITY.WMREID from WMRIGHTENTITY LEFT OUTER JOIN WMRIGHTUSER ON WMRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strsql_SvcCat.Append(p_strVuName)
            p_strsql_SvcCat.Append("' where")
            p_strsql_SvcCat.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strsql_SvcCat.Append(p_strEntityFinal)
            p_strsql_SvcCat.Append("'")
            p_oXmlResp.Append(TxtToBase64Enc(p_strsql_SvcCat.ToString()))
            p_oXmlResp.Append("]]></nb_ref_rq>")
            p_oXmlResp.Append("</values>")
            ' GetPagination is given the count SQL and the same command, so the list query text is
            ' assigned only after it returns. Its output sits between </values> and <cont>.
            p_oXmlResp.Append(GetPagination(p_strCurrentPage, p_strPageSize, p_strSqlCount.ToString(), p_oCmd))
            p_oCmd.CommandText = p_strSql.ToString()
            ' Clearing the builder does not affect CommandText, which already holds its own
            ' string.
            p_strSql.Remove(0, p_strSql.Length)
            p_oRds = p_oCmd.Execute

            '------------------------------------------------------------------------------
            ' Transformation du résultat (JEU D'enregistrements) en format XML
            '------------------------------------------------------------------------------
            If Not p_oRds.EOF Then

                '------------------------------------------------------------------------------
                ' Deplacement ? la page de données souhaitée
                '------------------------------------------------------------------------------
                ' le paramétre p_strCurrentPage contient le numéro de page
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Paging is done on the recordset: Move skips (page - 1) × size rows from the
                    ' first one, and GetRows then reads at most size rows. Example: page 3, size
                    ' 20 gives Move(40) and rows 41 to 60; with 47 rows in total, GetRows returns
                    ' 7. A non-numeric page or size makes CInt throw, ending in [27001]. With no
                    ' page given, the first size rows are read, so p_strPageSize must be numeric
                    ' whenever rows exist.
                    p_oRds.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    'le curseur doit rester cote serveur (autre instruction pour nombre page, sinon erreur au deuxieme appel)
                    p_oVAlues = p_oRds.GetRows(CInt(p_strPageSize))
                Else
                    'le curseur doit rester cote serveur (autre instruction pour nombre page, sinon erreur au deuxieme appel)
                    p_oVAlues = p_oRds.GetRows(CInt(p_strPageSize))
                End If

                ' All needed data is now in p_oVAlues, so the recordset is closed before the XML
                ' loop.
                p_oRds.Close()
                p_oRds = Nothing

                p_oXmlResp.Append("<cont>")

                ' GetRows returns a two-dimensional array indexed (field, record), so GetLength(1)
                ' is the number of records read for this page.
                For r = 0 To p_oVAlues.GetLength(1) - 1

                    ' reflist collects the WMREIDs of this page only, comma-separated in display
                    ' order, for example "12,15,40". ImplSetContractAccess reads REFLIST,
                    ' normalizes it with m_IdList, and limits its page-level DELETE and INSERT to
                    ' these ids.
                    If r = 0 Then
                        p_strListval.Append(p_oVAlues.GetValue(0, r))
                    Else
                        p_strListval.Append(",")
                        p_strListval.Append(p_oVAlues.GetValue(0, r))
                    End If

                    ' Attribute a carries the checked state. An ungranted row (ACC 0) on a paged
                    ' request gives 0 if its id is in p_strNbRefRmv, else 1 if p_strVisitPage
                    ' contains "(page)", else 0. A granted row, or any row without a page, shows
                    ' ACC as is, even if listed for removal. Example: page "3", visited "(1)(3)",
                    ' removals "(15)": ungranted id 15 gives 0, ungranted id 40 gives 1. The
                    ' parentheses keep "(1)" from matching inside "(11)".
                    p_oXmlResp.Append("<row a=""")

                    '---------------------------------------------------------------------------------
                    ' Construction flux XML en retour
                    '---------------------------------------------------------------------------------
                    '+ If s il y a deja un historique, <a> prend la valeur qui est dans le flux de <get>
                    '+ Sinon, <a> sera remis a 0 si le contrat est deja visite, si non il a ete suprimee
                    '- n1:variable suivante.
                    '+ Si le graphique est coche, <a> sera a 1 si non 0.
                    If String.Compare(p_oVAlues.GetValue(7, r).ToString(), "0") = 0 AndAlso Not String.IsNullOrEmpty(p_strCurrentPage) Then

                        ' m_HasId compares the WMREID text against every digit run of the removal
                        ' list, so whatever delimiters the client uses are accepted.
                        If m_HasId(p_strNbRefRmv, p_oVAlues.GetValue(0, r).ToString()) Then
                            p_oXmlResp.Append("0")
                        ElseIf p_strVisitPage.Contains("(" & p_strCurrentPage & ")") Then
                            p_oXmlResp.Append("1")
                        Else
                            p_oXmlResp.Append("0")
                        End If
                    Else
                        p_oXmlResp.Append(p_oVAlues.GetValue(7, r))
                    End If

                    p_oXmlResp.Append(""">")

                    p_oXmlResp.Append("<id>")
                    p_oXmlResp.Append(p_oVAlues.GetValue(0, r))
                    p_oXmlResp.Append("</id>")
                    p_oXmlResp.Append("<vpname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(1, r))
                    p_oXmlResp.Append("]]></vpname>")
                    p_oXmlResp.Append("<vxname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(2, r))
                    p_oXmlResp.Append("]]></vxname>")
                    p_oXmlResp.Append("<vcname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(3, r))
                    p_oXmlResp.Append("]]></vcname>")
                    p_oXmlResp.Append("<lib><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(4, r))
                    p_oXmlResp.Append("]]></lib>")
                    p_oXmlResp.Append("<ptc><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(5, r))
                    p_oXmlResp.Append("]]></ptc>")
                    p_oXmlResp.Append("<mode><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(6, r))
                    p_oXmlResp.Append("]]></mode>")
                    p_oXmlResp.Append("</row>")

                Next
                ' <reflist> sits inside <cont>, after the rows.
                p_oXmlResp.Append("<reflist>")
                p_oXmlResp.Append(p_strListval.ToString())
                p_oXmlResp.Append("</reflist>")
                p_oXmlResp.Append("</cont>")


            Else
                ' With no rows there is no <cont> element and therefore no <reflist>; the response
                ' ends after the pagination text.
                p_oRds = Nothing
            End If
            ' Objects are released here only on the success path. On failure, the catch passes
            ' whatever is still set to FreeDbContext.
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

            ImplLstContractAccess = p_oXmlResp.ToString()

        Catch p_oErr As Exception
            ' txID is 0 because this method starts no transaction. Objects already set to Nothing
            ' are passed as Nothing.
            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27001]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27001]" & p_oErr.Message)
            End If
        Finally
            ' Clears the GetRows array on both paths. It is still Nothing when no rows were found
            ' or the failure came before GetRows.
            If Not p_oVAlues Is Nothing Then
                Array.Clear(p_oVAlues, 0, p_oVAlues.Length)
                p_oVAlues = Nothing
            End If
            p_strSqlCount = Nothing
            p_strSql = Nothing
            p_strsql_SvcCat = Nothing
            p_strListval = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves which contracts user p_strVuname may see by rewriting that user's WMRIGHTUSER rows
    ''' inside one transaction. ADDACT "ALL" replaces the user's rows with every contract in scope,
    ''' and "NONE" deletes them all. An empty or absent ADDACT applies the page-level state from
    ''' NB_REF_ALL, NB_REF_RQ and REFLIST, the counterparts of nb_ref_all, nb_ref_rq and reflist
    ''' from ImplLstContractAccess. Any other ADDACT value changes nothing, and the empty
    ''' transaction is committed.
    ''' </summary>
    Public Sub ImplSetContractAccess(ByVal p_strVuname As String, ByRef p_arrValues As REQUESTDATA)

        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_strSql As New System.Text.StringBuilder("", 512)

        '---------------------------------------------------------------------------
        ' Variables pour la réaction en chaine
        '---------------------------------------------------------------------------
        Dim p_strListval() As String = Nothing
        Dim p_strListvalPst As New System.Text.StringBuilder("", 3072)
        Dim p_strNbRef As String = ""
        Dim p_strNbRefRmv As String = ""
        Dim p_strAddAct As String = ""
        Dim p_strSelCond As String = ""
        Dim p_strReflist As String = ""

        'transaction
        Dim txID As Integer = 0

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            ' The command is bound to this connection before BeginTrans, so every statement run on
            ' p_oCmd below, including any issued through goAsyncMode, is part of the transaction.
            ' txID stays 0 until BeginTrans returns its level, and that value is what the catch
            ' hands to FreeDbContext.
            p_oCmd.ActiveConnection = p_oCnx

            '-------------------------------------------------------------------------------
            ' debut transaction
            '-------------------------------------------------------------------------------
            txID = p_oCnx.BeginTrans()

            '---------------------------------------------------------------------------
            ' detection status de la liste des ressources de toutes les pages cote front
            '---------------------------------------------------------------------------
            If p_arrValues("NB_REF") IsNot Nothing Then
                ' Each key is read only when the indexer returns something, so an absent key
                ' leaves the empty-string default.
                p_strNbRef = p_arrValues("NB_REF").ToString()
            End If

            If p_arrValues("NB_REF_RMV") IsNot Nothing Then
                p_strNbRefRmv = p_arrValues("NB_REF_RMV").ToString()
            End If

            If p_arrValues("NB_REF_ALL") IsNot Nothing Then
                ' NB_REF_ALL goes into p_strAddAct, which the page-level branch tests for the
                ' exact, case-sensitive value "ALL".
                p_strAddAct = p_arrValues("NB_REF_ALL").ToString()
            End If

            If p_arrValues("NB_REF_RQ") IsNot Nothing Then
                ' Decodes the selection query that ImplLstContractAccess encoded into nb_ref_rq.
                ' The decoded SQL text goes to goAsyncMode, and whether it is empty gates the
                ' page-level branch.
                p_strSelCond = Base64ToTxtEnc(p_arrValues("NB_REF_RQ").ToString())
            End If

            If p_arrValues("REFLIST") IsNot Nothing Then
                ' REFLIST is the comma list of WMREIDs from the last listed page. Only the
                ' page-level branch reads it, after m_IdList has normalized it.
                p_strReflist = p_arrValues("REFLIST").ToString()
            End If

            '----------------------------------------------------------------------------------------------------
            ' reaction en chaine : recuperation liste des REFID des pages visitées pour un select all (filter)
            '----------------------------------------------------------------------------------------------------
            goAsyncMode(p_strAddAct, p_strSelCond, p_strNbRefRmv, p_strNbRef, p_strListvalPst, p_strListval, p_oCmd, "WMRIGHTUSER", "WMRIGHTUSER.WMREID")

            ' The goAsyncMode call just above receives the raw state strings, the command, and the
            ' table and column names WMRIGHTUSER and WMRIGHTUSER.WMREID. It fills p_strListvalPst,
            ' which the page-level INSERT uses as a NOT IN list. The user name is escaped only now
            ' because every statement below embeds it between quotes.
            p_strVuname = Replace(p_strVuname, "'", "''")

            '---------------------------------------------------------------------------
            '   Lancement des requetes SQL pour NONE ou ALL
            '---------------------------------------------------------------------------

            If p_arrValues("ADDACT") Is Nothing OrElse String.IsNullOrEmpty(p_arrValues("ADDACT").ToString()) Then
                ' The page-level path runs only when NB_REF_ALL is exactly "ALL" and a selection
                ' query came back. Otherwise nothing is written, and the commit below closes an
                ' empty transaction.
                If String.Compare(p_strAddAct, "ALL") = 0 AndAlso Not String.IsNullOrEmpty(p_strSelCond) Then

                    ' REFLIST is normalized before being pasted into two IN lists. A missing or
                    ' malformed list throws ArgumentException and sends the call to the [27003]
                    ' path with txID already set.
                    p_strReflist = m_IdList(p_strReflist)

                    'on supprime d abord les anciennes donnees
                    p_strSql.Append(" DELETE FROM WMRIGHTUSER WHERE WMRIGHTUSER.WMREID IN (")
                    ' The delete and insert are limited to this page's ids and this user, so rows
                    ' outside the page are untouched. Example: with REFLIST 12,15,40 and
                    ' p_strListvalPst holding 15, the user's rows for 12, 15 and 40 are deleted.
                    ' Then 12 and 40 are inserted again if they pass the scope filter, so 15 ends
                    ' up removed.
                    p_strSql.Append(p_strReflist)
                    p_strSql.Append(") ")
                    p_strSql.Append(" AND WMRIGHTUSER.VUNAME = '")
                    p_strSql.Append(p_strVuname)
                    p_strSql.Append("'")

                    p_oCmd.CommandText = p_strSql.ToString()
                    p_strSql.Remove(0, p_strSql.Length)
                    ' adExecuteNoRecords tells ADO the statement returns no rows, so no recordset
                    ' is built.
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    'on rajoute les nouvelles donnees
                    p_strSql.Append(" INSERT INTO WMRIGHTUSER (VUNAME,WMREID) SELECT '")
                    p_strSql.Append(p_strVuname)
                    ' The INSERT selects from WMRIGHTENTITY, so REFLIST ids that do not exist
                    ' there are skipped rather than inserted.
                    p_strSql.Append("',WMRIGHTENTITY.WMREID FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.WMREID IN (")
                    p_strSql.Append(p_strReflist)
                    p_strSql.Append(") ")

                    '20090709 Failles securite
                    'On verifie que l'entite du contexte de la lice
                    'ou la ou l'entite existe
                    If Entity_Name <> "$AA$" Then
                        ' This scope rule is shared with the ADDACT "ALL" branch. Outside $AA$
                        ' without the flag, only contracts whose WMVPNAME equals the context
                        ' entity are granted. With the flag, or in $AA$, WMVPNAME must equal the
                        ' VPNAME recorded in UTILS for the target user. If that user has no UTILS
                        ' row, the subquery yields NULL, the comparison is never true, and nothing
                        ' is inserted.
                        If b1000Compatibility Then
                            p_strSql.Append(" AND WMRIGHTENTITY.WMVPNAME=(SELECT VPNAME FROM UTILS WHERE VUNAME='")
                            p_strSql.Append(p_strVuname)
                            p_strSql.Append("')")
                        Else
                            p_strSql.Append(" AND WMRIGHTENTITY.WMVPNAME='")
                            p_strSql.Append(Entity_Name)
                            p_strSql.Append("'")
                        End If
                    Else
                        p_strSql.Append(" AND WMRIGHTENTITY.WMVPNAME=(SELECT VPNAME FROM UTILS WHERE VUNAME='")
                        p_strSql.Append(p_strVuname)
                        p_strSql.Append("')")
                    End If

                    ' With Option Strict Off, the Integer length converts to Boolean. The NOT IN
                    ' clause is therefore added only when p_strListvalPst holds text, so an empty
                    ' NOT IN () is never generated.
                    If (p_strListvalPst.Length) Then
                        p_strSql.Append(" AND WMRIGHTENTITY.WMREID NOT IN (")
                        p_strSql.Append(p_strListvalPst.ToString())
                        p_strSql.Append(")")
                    End If

                    p_oCmd.CommandText = p_strSql.ToString()
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

            ElseIf String.Compare(p_arrValues("ADDACT").ToString, "ALL") = 0 Then
                'on supprime d abord les anciennes donnees
                p_strSql.Append(" DELETE FROM WMRIGHTUSER WHERE WMRIGHTUSER.VUNAME = '")
                ' ALL wipes every WMRIGHTUSER row of the user, not just those in scope, then
                ' grants every WMRIGHTENTITY row that passes the scope filter. Example, outside
                ' $AA$ without the flag: a user holding contracts of entities E and F who receives
                ' ALL under E keeps only E's contracts.
                p_strSql.Append(p_strVuname)
                p_strSql.Append("'")

                p_oCmd.CommandText = p_strSql.ToString()
                p_strSql.Remove(0, p_strSql.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                p_strSql.Append(" INSERT INTO WMRIGHTUSER (VUNAME,WMREID) SELECT '")
                p_strSql.Append(p_strVuname)
                p_strSql.Append("',WMRIGHTENTITY.WMREID FROM WMRIGHTENTITY")
                ' Uses the same three-way scope choice as the page-level insert. Here the
                ' condition opens the WHERE clause because no id list precedes it.
                If Entity_Name <> "$AA$" Then

                    '20090709 Failles securite
                    If b1000Compatibility Then
                        p_strSql.Append(" WHERE WMRIGHTENTITY.WMVPNAME=(SELECT VPNAME FROM UTILS WHERE VUNAME='")
                        p_strSql.Append(p_strVuname)
                        p_strSql.Append("')")
                    Else
                        p_strSql.Append(" WHERE WMRIGHTENTITY.WMVPNAME='")
                        p_strSql.Append(Entity_Name)
                        p_strSql.Append("'")
                    End If

                Else

                    '20090709 Failles securite
                    'En mode $AA$ on verifie que l entite en parametre
                    'appartienne bien au contexte utilisateur
                    p_strSql.Append(" WHERE WMRIGHTENTITY.WMVPNAME=(SELECT VPNAME FROM UTILS WHERE VUNAME='")
                    p_strSql.Append(p_strVuname)
                    p_strSql.Append("')")

                End If

                p_oCmd.CommandText = p_strSql.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ElseIf String.Compare(p_arrValues("ADDACT").ToString, "NONE") = 0 Then
                'on supprime d abord les anciennes donnees
                p_strSql.Append(" DELETE FROM WMRIGHTUSER WHERE WMRIGHTUSER.VUNAME = '")
                ' NONE removes every WMRIGHTUSER row for the user across all entities, with no
                ' scope filter.
                p_strSql.Append(p_strVuname)
                p_strSql.Append("'")

                p_oCmd.CommandText = p_strSql.ToString()
                p_strSql.Remove(0, p_strSql.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            '-------------------------------------------------------------------------------
            ' commit de la transaction
            '-------------------------------------------------------------------------------

            p_oCnx.CommitTrans()

            ' Objects are released only after CommitTrans succeeds. A failing commit lands in the
            ' catch with txID still set.
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception
            Dim p_oRds As ADODB.Recordset = Nothing
            ' No recordset is used in this method, so a local Nothing fills FreeDbContext's first
            ' argument. txID is nonzero once BeginTrans has run.
            FreeDbContext(p_oRds, p_oCmd, p_oCnx, txID)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27003]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27003]" & p_oErr.Message)
            End If
        Finally
            p_strSql = Nothing
            p_strListvalPst = Nothing
        End Try

    End Sub

    '20080325 PROD-7252
    '********************************************************************************
    ' Retourne un objet XML listant les contrats d'une entité et de ses entités enfant
    ' de service EBICS T
    '********************************************************************************
    Public Function ImplLstContractEbicsT(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, _
                        ByVal p_strSqlWhere As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String


        '---------------------------------------------------------------------------
        ' Variables pour la construction et l'execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oXmlResp As New system.Text.StringBuilder("", 1024)
        ' Returns <lstfield> (sortable field descriptors and the current sort), the pagination
        ' text, then <ebicstlist> with one <row> per EBICS contract, paged through LimitSql. The
        ' names are swapped in this method: p_strSql accumulates the XML returned, and p_oXmlResp
        ' accumulates the list SQL. p_strSqlWhere is appended verbatim after an existing condition
        ' in both the count and list queries, so it must be empty or begin with " AND".
        Dim p_strSqlCount As New system.Text.StringBuilder("", 1024)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing
        Dim p_strSql As New System.Text.StringBuilder("", 8192)

        '---------------------------------------------------------------------------
        ' Variables pour descriptifs des champs SQL (table OBJTERM) 
        '---------------------------------------------------------------------------
        Dim p_objField As Hashtable = New Hashtable(12)
        Dim p_objListField As IDictionaryEnumerator = Nothing
        Dim p_strField As New System.Text.StringBuilder("", 1024)

        ImplLstContractEbicsT = ""

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction premiere partie requete SQL "count"
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                ' In the $AA$ context, every EBICSMD contract is included except those whose
                ' VCNAME is $AA$. The EBICSUSERS_DEM row is joined by VPNAME and by ALIAS with
                ' trailing spaces removed on both sides, so a padded alias still matches. The
                ' outer join keeps contracts with no EBICSUSERS_DEM row.
                p_strSqlCount.Append(" select count(*) AS NUMELMNT from EBICSMD ")
                p_strSqlCount.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSqlCount.Append(" WHERE EBICSMD.VCNAME <> '$AA$'")
                ' Appended identically to the list query below, so the count covers exactly the
                ' rows that are paged.
                p_strSqlCount.Append(p_strSqlWhere)
            Else
                ' Other contexts comma-join WMRIGHTENTITY, the derived table T from m_AddCloison,
                ' and EBICSMD. They require the VPNAME/VXNAME/VCNAME triple to match, the fixed
                ' PROTOCOLE value, CONTRACTMODE 0 and WMREID = T.WMREID, so only contracts visible
                ' through the cloison count.
                p_strSqlCount.Append(" select count(*) AS NUMELMNT from WMRIGHTENTITY,")
                Call m_AddCloison(p_strSqlCount)
                p_strSqlCount.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSqlCount.Append(" WHERE ")
                p_strSqlCount.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_strSqlCount.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_strSqlCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_strSqlCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_strSqlCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_strSqlCount.Append(p_strSqlWhere)
            End If

            '-------------------------------------------------------------------------------
            ' Recuperation des champs par Ordre alphabetique dans la table TERM
            '-------------------------------------------------------------------------------
            If String.IsNullOrEmpty(p_strFieldId) Then
                ' The default sort descriptor is field id 5001 (VPNAME in m_GetField), descending.
                ' This matches the ORDER BY EBICSMD.VPNAME DESC applied further down, and the
                ' output carries the attribute name filedid as written.
                p_strSql.Append("<lstfield filedid=""")
                p_strSql.Append("5001")
                p_strSql.Append("""")
                p_strSql.Append(" orderby=""")
                p_strSql.Append("desc")
                p_strSql.Append(""">")
            Else
                ' A supplied field id and direction are echoed as given, and the same pair drives
                ' the ORDER BY lookup below.
                p_strSql.Append("<lstfield ")
                p_strSql.Append("filedid=""")
                p_strSql.Append(p_strFieldId)
                p_strSql.Append("""")
                p_strSql.Append(" orderby=""")
                p_strSql.Append(p_strOrderBy)
                p_strSql.Append(""">")
            End If

            ' Must run before the select is built: it adds the <item> elements inside <lstfield>
            ' and fills p_strField, whose text becomes the select column list.
            Call m_GetField(p_objField, "EBICS_T", Nothing, p_strSql, p_strField)
            p_strSql.Append("</lstfield>")

            '---------------------------------------------------------------------------
            ' Construction de la requete SQL pour la liste de contrats d'une entité
            '---------------------------------------------------------------------------

            If Entity_Name = "$AA$" Then
                ' The list query repeats the count query's FROM and WHERE exactly, with the
                ' m_GetField columns in place of count(*). Keeping them identical keeps the page
                ' count consistent with the rows.
                p_oXmlResp.Append(" select ")
                p_oXmlResp.Append(p_strField.ToString())
                p_oXmlResp.Append(" from EBICSMD ")
                p_oXmlResp.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_oXmlResp.Append(" WHERE EBICSMD.VCNAME <> '$AA$'")
                p_oXmlResp.Append(p_strSqlWhere)
            Else
                p_oXmlResp.Append(" select ")
                p_oXmlResp.Append(p_strField.ToString())
                p_oXmlResp.Append(" from WMRIGHTENTITY,")
                Call m_AddCloison(p_oXmlResp)
                p_oXmlResp.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_oXmlResp.Append(" WHERE ")
                p_oXmlResp.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_oXmlResp.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_oXmlResp.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_oXmlResp.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_oXmlResp.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_oXmlResp.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_oXmlResp.Append(p_strSqlWhere)
            End If

            If String.IsNullOrEmpty(p_strFieldId) Then
                ' With no field id, rows are sorted by VPNAME descending, as announced in the
                ' default <lstfield>.
                p_oXmlResp.Append(" order by EBICSMD.VPNAME DESC")
            Else
                ' Finds the field name whose id equals p_strFieldId. Its table is EBICSUSERS_DEM
                ' when p_strField contains "EBICSUSERS_DEM.NAME,", otherwise EBICSMD. Example: id
                ' 5004 maps to STATE, and "EBICSUSERS_DEM.STATE," is present, so " order by
                ' EBICSUSERS_DEM.STATE asc" is appended for "asc"; id 5000 gives EBICSMD.LIBELLE.
                ' Ids are unique in the map, so at most one ORDER BY is added, and an unknown id
                ' adds none.
                p_objListField = p_objField.GetEnumerator()
                While p_objListField.MoveNext()
                    If String.Compare(p_objListField.Value.ToString(), p_strFieldId) = 0 Then
                        'champs de la table EBICSUSERS_DEM
                        If p_strField.ToString().Contains("EBICSUSERS_DEM." & p_objListField.Key.ToString() & ",") Then
                            p_oXmlResp.Append(" order by EBICSUSERS_DEM.")
                            p_oXmlResp.Append(p_objListField.Key.ToString())
                            p_oXmlResp.Append(" ")
                            p_oXmlResp.Append(p_strOrderBy)
                        Else
                            p_oXmlResp.Append(" order by EBICSMD.")
                            p_oXmlResp.Append(p_objListField.Key.ToString())
                            p_oXmlResp.Append(" ")
                            p_oXmlResp.Append(p_strOrderBy)
                        End If

                    End If
                End While
            End If

            '-------------------------------------------------------------------------------------------------
            ' Transformation du résultat (JEU D'enregistrements) en format XML 
            ' de la liste des services du partenaire 
            '-------------------------------------------------------------------------------------------------
            p_strSql.Append(GetPagination(p_strCurrentPage, p_strPageSize, p_strSqlCount.ToString(), p_oCmd))


            '----------------------------------------------------------------------------
            ' 20050920 LIMITSQL
            '----------------------------------------------------------------------------

            p_oCmd.CommandText = LimitSql(p_oXmlResp.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            p_oXmlResp.Remove(0, p_oXmlResp.Length)
            p_oRds = p_oCmd.Execute()

            ' <ebicstlist> is always emitted, and is empty when the page has no rows. Each <row>
            ' is filled by DbDataBinding from the current record, in the column order of
            ' m_GetField.
            p_strSql.Append("<ebicstlist>")
            If Not p_oRds.EOF Then
                While Not p_oRds.EOF
                    p_strSql.Append("<row>")
                    DbDataBinding(p_strSql, p_oRds)
                    p_strSql.Append("</row>")
                    p_oRds.MoveNext()
                End While
            End If
            p_strSql.Append("</ebicstlist>")

            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

            ImplLstContractEbicsT = p_strSql.ToString()

        Catch p_oErr As Exception
            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27004]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27004]" & p_oErr.Message)
            End If
        Finally
            p_strSqlCount = Nothing
            p_oXmlResp = Nothing
            p_objField = Nothing
            p_strField = Nothing
            p_objListField = Nothing
            p_strSql = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads one EBICS contract by VP name and alias: host, partner and user ids, the three
    ''' certificates and the contract triple. It copies them onto a SERVERCOMLib.Ebics object with
    ''' paths, DSN and names from the base class, then calls GenInitLetter with p_strRptFile as the
    ''' temporary file name. When nothing matches, or the contract lies outside the caller's
    ''' visibility, GenInitLetter is not called and no error is raised.
    ''' </summary>
    Public Sub ImplGenEbicsInitLetter(ByVal p_strVpname As String, ByVal p_strAlias As String, _
                ByVal p_strRptFile As String)
        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oEbics As SERVERCOMLib.Ebics = New SERVERCOMLib.EbicsClass
        Dim p_strSql As New System.Text.StringBuilder("", 1024)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction du SQL pour recuperer les informations EBICS
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                ' In the $AA$ context, any EBICSMD contract whose VPNAME and VCNAME differ from
                ' $AA$ can be targeted. Other contexts add the WMRIGHTENTITY and cloison join used
                ' by ImplLstContractEbicsT, so a contract the caller cannot list cannot be
                ' targeted here either.
                p_strSql.Append(" select EBICSUSERS_DEM.HOSTID,EBICSUSERS_DEM.PARTNERID,EBICSUSERS_DEM.USERID,")
                p_strSql.Append("EBICSUSERS_DEM.SIG_CERTIFICATE,EBICSUSERS_DEM.ENC_CERTIFICATE,EBICSUSERS_DEM.AUT_CERTIFICATE,")
                p_strSql.Append("EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from EBICSMD ")
                p_strSql.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE EBICSMD.VPNAME <> '$AA$' AND EBICSMD.VCNAME <> '$AA$'")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                ' Alias and VP name are escaped with String.Replace, so a Nothing argument throws
                ' before the query runs and ends in [27005]. EBICSMD.ALIAS is compared directly
                ' here, without the rtrim used in the join.
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            Else
                p_strSql.Append(" select EBICSUSERS_DEM.HOSTID,EBICSUSERS_DEM.PARTNERID,EBICSUSERS_DEM.USERID,")
                p_strSql.Append("EBICSUSERS_DEM.SIG_CERTIFICATE,EBICSUSERS_DEM.ENC_CERTIFICATE,EBICSUSERS_DEM.AUT_CERTIFICATE,")
                p_strSql.Append("EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from WMRIGHTENTITY,")
                Call m_AddCloison(p_strSql)
                p_strSql.Append(" , EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE ")
                p_strSql.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_strSql.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            End If
            p_oCmd.CommandText = p_strSql.ToString()
            p_oRds = p_oCmd.Execute

            ' Only the first row is read. With no row, GenInitLetter is not called.
            If Not p_oRds.EOF Then


                ' Each DBNull becomes an empty string, and other values are converted to text and
                ' trimmed. The exceptions are SIG_CERTIFICATE and ENC_CERTIFICATE, which are
                ' passed untrimmed.
                If p_oRds.Fields("HOSTID").Value Is System.DBNull.Value Then
                    p_oEbics.HostID = ""
                Else
                    p_oEbics.HostID = (p_oRds.Fields("HOSTID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("PARTNERID").Value Is System.DBNull.Value Then
                    p_oEbics.PartnerID = ""
                Else
                    p_oEbics.PartnerID = (p_oRds.Fields("PARTNERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("USERID").Value Is System.DBNull.Value Then
                    p_oEbics.UserID = ""
                Else
                    p_oEbics.UserID = (p_oRds.Fields("USERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("SIG_CERTIFICATE").Value Is System.DBNull.Value Then
                    p_oEbics.SigCert = ""
                Else
                    p_oEbics.SigCert = (p_oRds.Fields("SIG_CERTIFICATE").Value).ToString()
                End If

                If p_oRds.Fields("AUT_CERTIFICATE").Value Is System.DBNull.Value Then
                    p_oEbics.AutCert = ""
                Else
                    p_oEbics.AutCert = (p_oRds.Fields("AUT_CERTIFICATE").Value).ToString().Trim()
                End If

                If p_oRds.Fields("ENC_CERTIFICATE").Value Is System.DBNull.Value Then
                    p_oEbics.EncCert = ""
                Else
                    p_oEbics.EncCert = (p_oRds.Fields("ENC_CERTIFICATE").Value).ToString()
                End If

                If p_oRds.Fields("VPNAME").Value Is System.DBNull.Value Then
                    p_oEbics.EntityName = ""
                Else
                    p_oEbics.EntityName = (p_oRds.Fields("VPNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VXNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ServiceName = ""
                Else
                    p_oEbics.ServiceName = (p_oRds.Fields("VXNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VCNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ClientName = ""
                Else
                    p_oEbics.ClientName = (p_oRds.Fields("VCNAME").Value).ToString().Trim()
                End If


                'CERBERETNED-4132
                p_oEbics.InstallPath = Install_Path
                ' All properties are assigned before GenInitLetter because the call takes no
                ' arguments. The file name comes straight from the caller.
                p_oEbics.TempFileName = p_strRptFile

                p_oEbics.Dsn = Dsn_App
                p_oEbics.DuplicataName = Duplicata_Name
                p_oEbics.ComputerName = Computer_Name

                p_oEbics.GenInitLetter()

            End If
            ' Close runs whether or not a row was found.
            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception

            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)


            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27005]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27005]" & p_oErr.Message)
            End If
        Finally
            p_oEbics = Nothing
            p_strSql = Nothing
        End Try

    End Sub

    '********************************************************************************
    '   Ajoute la cloison 
    ' INPUT VARIABLE 
    '       
    ' OUTPUT VARIABLE
    '   p_strSQL as String()
    '********************************************************************************
    Private Sub m_AddCloison(ByRef p_strSQL As System.Text.StringBuilder, Optional ByVal p_strClauseName As String = "T")
        '-------------------------------------------------------------
        ' Ajout de la cloison
        ' ajout de la modif DBBX-52774 20081106
        '-------------------------------------------------------------

        '20090707 Failles securite
        If b1000Compatibility And Entity_Type = 2 Then
            ' Appends a parenthesized derived table of WMREIDs followed by an alias, for use right
            ' after "FROM WMRIGHTENTITY," with a join on alias.WMREID. With the flag and
            ' Entity_Type 2, it lists the distinct WMREIDs of contracts whose WMVPNAME is the
            ' context entity or an entity attached to it. Otherwise it lists the WMREIDs granted
            ' to User_Name, as in " (SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='u1') T".
            ' Entity_Name and User_Name are pasted between quotes as held.
            p_strSQL.Append(" (SELECT DISTINCT WMREID FROM WMRIGHTENTITY WHERE WMVPNAME IN (SELECT VPNAME FROM ENTITE WHERE VPNAME='")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("'  OR ATTACH_ENTITY='")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("')) ")
            ' p_strClauseName lets one query use the cloison twice; the AUDITPART queries pass
            ' "T1" for the second half of their UNION.
            p_strSQL.Append(p_strClauseName)
        Else
            ' This form has no DISTINCT, so two WMRIGHTUSER rows of the user for one contract make
            ' that contract join twice. The entity form above uses DISTINCT.
            p_strSQL.Append(" (SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME='")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("') ")
            p_strSQL.Append(p_strClauseName)
        End If

    End Sub

    '********************************************************************************
    ' Retourne la requete SQL pour la selection des champs ou valeurs 
    ' (ex: lice, partenaire, contrat, ...)
    '********************************************************************************
    Private Sub m_GetSelectSql(ByVal p_strTypeMenu As String, _
                ByRef p_strSQLCount As System.Text.StringBuilder, ByRef p_strSQL As System.Text.StringBuilder, ByRef p_strFunc As String)

        ' For one menu type, fills a count query aliased NUMELMNT, the list query, and the
        ' function-call text returned in <func>. The $AA$ context reads WMCONTRACT or the EBICS
        ' tables directly, filtered on CONTRACTMODE 0, the fixed PROTOCOLE value and names other
        ' than $AA$. Other contexts go through m_AddCloison. An unknown, case-mismatched type
        ' leaves both builders empty and p_strFunc as the caller set it. The columns chosen here
        ' must match the fields ImplLstSelectMenu reads for the same type.
        Try
            If String.Compare(p_strTypeMenu, "PART") = 0 Then

                If Entity_Name = "$AA$" Then
                    ' PART lists distinct VPNAMEs. count(distinct VPNAME) on the same filter as
                    ' the derived TABPART table keeps pagination aligned with the listed rows.
                    p_strSQLCount.Append("select count(distinct (VPNAME)) AS NUMELMNT from WMCONTRACT")
                    p_strSQLCount.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456")
                    p_strSQL.Append("SELECT TABPART.VPNAME FROM (select distinct VPNAME from WMCONTRACT")
                    p_strSQL.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456) TABPART ")
                    p_strSQL.Append(" ORDER BY TABPART.VPNAME ASC")
                Else
                    ' Other contexts filter only through the cloison join; no CONTRACTMODE or
                    ' PROTOCOLE condition is added here.
                    p_strSQLCount.Append("select count(distinct (WMRIGHTENTITY.VPNAME)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" WHERE")
                    p_strSQLCount.Append(" WMRIGHTENTITY.WMREID = T.WMREID")

                    p_strSQL.Append("SELECT TABPART.VPNAME FROM (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" WHERE")
                    p_strSQL.Append(" WMRIGHTENTITY.WMREID = T.WMREID")

                    p_strSQL.Append(") TABPART ")
                    p_strSQL.Append(" ORDER BY TABPART.VPNAME ASC")

                End If

                ' Most types return this text; AUDITPART and AUDITUTIL return an empty string.
                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "AUDITPART") = 0 Then
                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(distinct (VPNAME)) AS NUMELMNT from WMCONTRACT")
                    p_strSQLCount.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456")
                    p_strSQL.Append("SELECT TABPART.VPNAME FROM (select distinct VPNAME from WMCONTRACT")
                    p_strSQL.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456) TABPART ")
                    p_strSQL.Append(" ORDER BY TABPART.VPNAME ASC")
                Else
                    ' AUDITPART outside $AA$ lists names taken both from VPNAME and from VCNAME
                    ' (renamed VPNAME) of visible contracts, with null VCNAMEs excluded. UNION
                    ' already removes duplicates, and the count uses count(distinct) while the
                    ' list adds GROUP BY, so both give one row per name. Example: contracts (A,
                    ' client B) and (A, client C) give A, B and C.
                    p_strSQLCount.Append("SELECT count(distinct TABPART.VPNAME) AS NUMELMNT FROM (")
                    p_strSQLCount.Append(" select WMRIGHTENTITY.VPNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" WHERE")
                    p_strSQLCount.Append(" WMRIGHTENTITY.WMREID = T.WMREID")

                    p_strSQLCount.Append(" UNION ")
                    p_strSQLCount.Append(" select WMRIGHTENTITY.VCNAME AS VPNAME from WMRIGHTENTITY,")
                    ' Each half of the UNION has its own cloison; the second gets alias T1 and is
                    ' joined on T1.WMREID.
                    Call m_AddCloison(p_strSQLCount, "T1")
                    p_strSQLCount.Append(" WHERE")
                    p_strSQLCount.Append(" WMRIGHTENTITY.WMREID = T1.WMREID")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
                    p_strSQLCount.Append(") TABPART ")

                    p_strSQL.Append("SELECT TABPART.VPNAME FROM (")
                    p_strSQL.Append(" select WMRIGHTENTITY.VPNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" WHERE")
                    p_strSQL.Append(" WMRIGHTENTITY.WMREID = T.WMREID")

                    p_strSQL.Append(" UNION ")
                    p_strSQL.Append(" select WMRIGHTENTITY.VCNAME AS VPNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL, "T1")
                    p_strSQL.Append(" WHERE")
                    p_strSQL.Append(" WMRIGHTENTITY.WMREID = T1.WMREID")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
                    p_strSQL.Append(") TABPART ")

                    p_strSQL.Append(" GROUP BY TABPART.VPNAME ORDER BY TABPART.VPNAME ASC")


                End If

                p_strFunc = ""

            ElseIf String.Compare(p_strTypeMenu, "SVC") = 0 Then

                ' SVC and CLIENT mirror PART, for VXNAME and VCNAME respectively.
                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(distinct (VXNAME)) AS NUMELMNT from WMCONTRACT")
                    p_strSQLCount.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456")
                    p_strSQL.Append("SELECT TABSVC.VXNAME FROM (select distinct VXNAME from WMCONTRACT")
                    p_strSQL.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456) TABSVC ")
                    p_strSQL.Append(" ORDER BY TABSVC.VXNAME ASC")
                Else
                    p_strSQLCount.Append("select count(distinct (WMRIGHTENTITY.VXNAME)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" WHERE")
                    p_strSQLCount.Append(" WMRIGHTENTITY.WMREID = T.WMREID")
                    p_strSQL.Append("SELECT TABSVC.VXNAME FROM (select distinct WMRIGHTENTITY.VXNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" WHERE")
                    p_strSQL.Append(" WMRIGHTENTITY.WMREID = T.WMREID")
                    p_strSQL.Append(") TABSVC ")
                    p_strSQL.Append(" ORDER BY TABSVC.VXNAME ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "CLIENT") = 0 Then

                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(distinct (VCNAME)) AS NUMELMNT from WMCONTRACT")
                    p_strSQLCount.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456")
                    p_strSQL.Append("SELECT TABCLIENT.VCNAME FROM (select distinct VCNAME from WMCONTRACT")
                    p_strSQL.Append(" WHERE CONTRACTMODE=0 AND VPNAME<>'$AA$' AND VCNAME<>'$AA$' AND PROTOCOLE=268435456) TABCLIENT ")
                    p_strSQL.Append(" ORDER BY TABCLIENT.VCNAME ASC")
                Else
                    p_strSQLCount.Append("select count(distinct (WMRIGHTENTITY.VCNAME)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" WHERE")
                    p_strSQLCount.Append(" WMRIGHTENTITY.WMREID = T.WMREID")
                    p_strSQL.Append("SELECT TABCLIENT.VCNAME FROM (select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" WHERE")
                    p_strSQL.Append(" WMRIGHTENTITY.WMREID = T.WMREID")
                    p_strSQL.Append(") TABCLIENT")
                    p_strSQL.Append(" ORDER BY TABCLIENT.VCNAME ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "HOSTID") = 0 Then
                If Entity_Name = "$AA$" Then
                    ' HOSTID, PARTID and USERID list distinct non-null EBICSUSERS_DEM values for
                    ' contracts, matched through the rtrim alias join. In $AA$ the comma join with
                    ' its WHERE is an inner join, so contracts without an EBICSUSERS_DEM row are
                    ' dropped.
                    p_strSQLCount.Append("select count(distinct (HOSTID)) AS NUMELMNT from EBICSUSERS_DEM,EBICSMD")
                    p_strSQLCount.Append(" WHERE HOSTID IS NOT NULL")
                    p_strSQLCount.Append(" AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$'")

                    p_strSQL.Append("SELECT TABHOSTID.HOSTID FROM (select distinct HOSTID from EBICSUSERS_DEM,EBICSMD")
                    p_strSQL.Append(" WHERE HOSTID IS NOT NULL AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$') TABHOSTID")
                    p_strSQL.Append(" ORDER BY TABHOSTID.HOSTID ASC")
                Else
                    ' Outside $AA$ the left outer join keeps contracts without an EBICSUSERS_DEM
                    ' row, but the IS NOT NULL condition on the listed column removes them again.
                    p_strSQLCount.Append("select count(distinct (EBICSUSERS_DEM.HOSTID)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQLCount.Append(" WHERE ")
                    p_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.HOSTID IS NOT NULL")

                    p_strSQL.Append("SELECT TABHOSTID.HOSTID FROM (select distinct EBICSUSERS_DEM.HOSTID from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQL.Append(" WHERE ")
                    p_strSQL.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQL.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.HOSTID IS NOT NULL) TABHOSTID")
                    p_strSQL.Append(" ORDER BY TABHOSTID.HOSTID ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "PARTID") = 0 Then
                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(distinct (PARTNERID)) AS NUMELMNT from EBICSUSERS_DEM,EBICSMD")
                    p_strSQLCount.Append(" WHERE PARTNERID IS NOT NULL")
                    p_strSQLCount.Append(" AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$'")

                    p_strSQL.Append("SELECT TABPARTID.PARTNERID FROM (select distinct PARTNERID from EBICSUSERS_DEM,EBICSMD")
                    p_strSQL.Append(" WHERE PARTNERID IS NOT NULL AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$') TABPARTID")
                    p_strSQL.Append(" ORDER BY TABPARTID.PARTNERID ASC")
                Else
                    p_strSQLCount.Append("select count(distinct (EBICSUSERS_DEM.PARTNERID)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQLCount.Append(" WHERE ")
                    p_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.PARTNERID IS NOT NULL")

                    p_strSQL.Append("SELECT TABPARTID.PARTNERID FROM (select distinct EBICSUSERS_DEM.PARTNERID from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQL.Append(" WHERE ")
                    p_strSQL.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQL.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.PARTNERID IS NOT NULL) TABPARTID")
                    p_strSQL.Append(" ORDER BY TABPARTID.PARTNERID ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "USERID") = 0 Then
                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(distinct (USERID)) AS NUMELMNT from EBICSUSERS_DEM,EBICSMD")
                    p_strSQLCount.Append(" WHERE USERID IS NOT NULL")
                    p_strSQLCount.Append(" AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$'")

                    p_strSQL.Append("SELECT TABUSERID.USERID FROM (select distinct USERID from EBICSUSERS_DEM,EBICSMD")
                    p_strSQL.Append(" WHERE USERID IS NOT NULL AND EBICSUSERS_DEM.VPNAME=EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)}={fn rtrim(EBICSMD.ALIAS)} AND EBICSMD.VPNAME<>'$AA$' AND EBICSMD.VCNAME<>'$AA$') TABUSERID")
                    p_strSQL.Append(" ORDER BY TABUSERID.USERID ASC")
                Else
                    p_strSQLCount.Append("select count(distinct (EBICSUSERS_DEM.USERID)) AS NUMELMNT from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQLCount)
                    p_strSQLCount.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQLCount.Append(" WHERE ")
                    p_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.USERID IS NOT NULL")

                    p_strSQL.Append("SELECT TABUSERID.USERID FROM (select distinct EBICSUSERS_DEM.USERID from WMRIGHTENTITY,")
                    Call m_AddCloison(p_strSQL)
                    p_strSQL.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                    p_strSQL.Append(" WHERE ")
                    p_strSQL.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                    p_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                    p_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                    p_strSQL.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID AND EBICSUSERS_DEM.USERID IS NOT NULL) TABUSERID")
                    p_strSQL.Append(" ORDER BY TABUSERID.USERID ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "UTIL") = 0 Then
                If Entity_Name = "$AA$" Then
                    ' UTIL in $AA$ lists users of any entity that appears as VPNAME in
                    ' WMRIGHTENTITY, excluding $AA$. ID is VUNAME and LABEL is "NOM - PRENOM",
                    ' built with ODBC {fn concat} escape sequences that the driver translates.
                    p_strSQLCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY WHERE VPNAME<>'$AA$')")
                    p_strSQL.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY WHERE VPNAME<>'$AA$')")
                    p_strSQL.Append(" ORDER BY UTILS.NOM_UTIL ASC")
                Else
                    ' UTIL elsewhere lists users whose VPNAME is the VPNAME of a contract with at
                    ' least one WMRIGHTUSER grant. With the flag and Entity_Type 2, those
                    ' contracts must belong to the context entity or its attached entities;
                    ' otherwise they must be granted to User_Name.
                    p_strSQLCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in ")
                    '20090709 Failles securite
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQLCount.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQLCount.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQLCount.Append(Entity_Name)
                        p_strSQLCount.Append("'  OR ATTACH_ENTITY='")
                        p_strSQLCount.Append(Entity_Name)
                        p_strSQLCount.Append("'))")
                    Else
                        p_strSQLCount.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQLCount.Append(User_Name)
                        p_strSQLCount.Append("')")
                    End If

                    p_strSQL.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in ")

                    '20090709 Failles securite
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQL.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQL.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'  OR ATTACH_ENTITY='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'))")
                    Else
                        p_strSQL.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQL.Append(User_Name)
                        p_strSQL.Append("')")
                    End If

                    p_strSQL.Append(" ORDER BY UTILS.NOM_UTIL ASC")

                End If

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "AUDITUTIL") = 0 Then
                If Entity_Name = "$AA$" Then
                    p_strSQLCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY WHERE VPNAME<>'$AA$')")
                    p_strSQL.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY WHERE VPNAME<>'$AA$')")
                    p_strSQL.Append(" ORDER BY UTILS.NOM_UTIL ASC")
                Else
                    ' AUDITUTIL uses the same scopes as UTIL. The user's VPNAME may match either a
                    ' contract VPNAME or a non-null contract VCNAME, combined by UNION inside the
                    ' IN list.
                    p_strSQLCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (")
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQLCount.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQLCount.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQLCount.Append(Entity_Name)
                        p_strSQLCount.Append("'  OR ATTACH_ENTITY='")
                        p_strSQLCount.Append(Entity_Name)
                        p_strSQLCount.Append("'))")
                    Else
                        p_strSQLCount.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQLCount.Append(User_Name)
                        p_strSQLCount.Append("')")
                    End If
                    p_strSQLCount.Append(" UNION ")
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQLCount.Append("(select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQLCount.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQLCount.Append(Entity_Name)
                        p_strSQLCount.Append("'  OR ATTACH_ENTITY='")
                        p_strSQLCount.Append(Entity_Name)
                        ' This branch deliberately leaves its sub-select open. The shared " AND
                        ' VCNAME IS NOT NULL))" appended after the If closes it together with the
                        ' IN list opened above, so the null filter applies in both branches; the
                        ' list query below follows the same pattern.
                        p_strSQLCount.Append("')")
                    Else
                        p_strSQLCount.Append("(select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQLCount.Append(User_Name)
                        p_strSQLCount.Append("'")
                    End If
                    p_strSQLCount.Append(" AND VCNAME IS NOT NULL))")

                    p_strSQL.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (")
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQL.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQL.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'  OR ATTACH_ENTITY='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'))")
                    Else
                        p_strSQL.Append("(select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQL.Append(User_Name)
                        p_strSQL.Append("')")
                    End If
                    p_strSQL.Append(" UNION ")
                    If b1000Compatibility And Entity_Type = 2 Then
                        p_strSQL.Append("(select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And WMVPNAME IN ")
                        p_strSQL.Append("(SELECT VPNAME FROM ENTITE WHERE VPNAME='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'  OR ATTACH_ENTITY='")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("')")
                    Else
                        p_strSQL.Append("(select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID=WMRIGHTUSER.WMREID And VUNAME='")
                        p_strSQL.Append(User_Name)
                        p_strSQL.Append("'")
                    End If
                    p_strSQL.Append(" AND VCNAME IS NOT NULL))")

                    p_strSQL.Append(" ORDER BY UTILS.NOM_UTIL ASC")
                End If

                p_strFunc = ""

            ElseIf String.Compare(p_strTypeMenu, "SVCFUNC") = 0 Then

                ' SVCFUNC and SVCTRS use no entity scope and filter on NUMLANG = Num_Lang + 1.
                ' Example: Num_Lang "0" gives NUMLANG = 1. A non-numeric Num_Lang makes CInt
                ' throw, and the call ends with [27007].
                p_strSQLCount.Append(" select COUNT(*) AS NUMELMNT from PSFNTRS WHERE")
                p_strSQLCount.Append(" NUMLANG = ")
                p_strSQLCount.Append(CInt(Num_Lang) + 1)

                ' LABEL reads "short text (FNNAME)"; SVCTRS builds the same shape from TEXTCOURTP
                ' and VXNAME.
                p_strSQL.Append(" select FNNAME AS ID, {fn concat ({fn concat ({fn concat (TEXTCOURTFN,' (')},FNNAME)},')')} AS LABEL FROM PSFNTRS WHERE")
                p_strSQL.Append(" NUMLANG = ")
                p_strSQL.Append(CInt(Num_Lang) + 1)
                p_strSQL.Append(" ORDER BY TEXTCOURTFN ASC")

                p_strFunc = "UpdateEbicsCntrLst()"

            ElseIf String.Compare(p_strTypeMenu, "SVCTRS") = 0 Then

                p_strSQLCount.Append(" select COUNT(*) AS NUMELMNT from PSSRVC WHERE")
                p_strSQLCount.Append(" NUMLANG = ")
                p_strSQLCount.Append(CInt(Num_Lang) + 1)

                p_strSQL.Append(" select VXNAME AS ID, {fn concat ({fn concat ({fn concat (TEXTCOURTP,' (')},VXNAME)},')')} AS LABEL FROM PSSRVC WHERE")
                p_strSQL.Append(" NUMLANG = ")
                p_strSQL.Append(CInt(Num_Lang) + 1)

                p_strSQL.Append(" ORDER BY TEXTCOURTP ASC")

                p_strFunc = "UpdateEbicsCntrLst()"

            End If

        Catch p_oErr As Exception
            ' Nothing is opened in this method, so there is nothing to free; only the error is
            ' raised, with [27007].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27007]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27007]" & p_oErr.Message)
            End If
        End Try

    End Sub

    '********************************************************************************
    'methodes pour listes deroulantes taches
    '********************************************************************************
    Public Function ImplLstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String) As String


        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        ' Returns one page of a selection menu. It emits the pagination text from the count query,
        ' then <select> holding the <func> text, the menu type, the opener form name, and one
        ' <item id> with a CDATA <label> per row. m_GetSelectSql supplies the SQL, and LimitSql
        ' restricts the list query to the requested page. p_strTypeMenu and p_strOpenerFormName
        ' are echoed as passed.
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing
        Dim p_oXmlResp As New System.Text.StringBuilder("", 8192)
        Dim p_strSql As New System.Text.StringBuilder("", 1024)
        Dim p_strSqlCount As New System.Text.StringBuilder("", 1024)
        Dim p_strGivenFunc As String = ""

        ImplLstSelectMenu = ""

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction de la requete SQL
            '---------------------------------------------------------------------------
            Call m_GetSelectSql(p_strTypeMenu, p_strSqlCount, p_strSql, p_strGivenFunc)


            '---------------------------------------------------------------------------
            ' Pagination
            '---------------------------------------------------------------------------
            p_oXmlResp.Append(GetPagination(p_strCurrentPage, p_strPageSize, p_strSqlCount.ToString(), p_oCmd))
            ' Paging is done in SQL, as in ImplLstContractEbicsT; GetPagination runs first on the
            ' count query with the same command.
            p_oCmd.CommandText = LimitSql(p_strSql.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            p_strSql.Remove(0, p_strSql.Length)
            p_oRds = p_oCmd.Execute

            '---------------------------------------------------------------------------
            ' Transformation en flux XML du champ
            '---------------------------------------------------------------------------
            p_oXmlResp.Append("<select>")
            p_oXmlResp.Append("<func>")
            p_oXmlResp.Append(p_strGivenFunc)
            p_oXmlResp.Append("</func>")
            p_oXmlResp.Append("<type>")
            p_oXmlResp.Append(p_strTypeMenu)
            p_oXmlResp.Append("</type>")
            p_oXmlResp.Append("<openerformname>")
            p_oXmlResp.Append(p_strOpenerFormName)
            p_oXmlResp.Append("</openerformname>")

            If Not p_oRds.EOF Then
                While Not p_oRds.EOF
                    ' PART and AUDITPART both read VPNAME, because the AUDITPART union renames
                    ' VCNAME to VPNAME. PART, AUDITPART, SVC and CLIENT values are trimmed, while
                    ' HOSTID, PARTID and USERID values are appended as returned.
                    If String.Compare(p_strTypeMenu, "PART") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append((p_oRds.Fields("VPNAME").Value).ToString().Trim())
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append((p_oRds.Fields("VPNAME").Value).ToString().Trim())
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "AUDITPART") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append((p_oRds.Fields("VPNAME").Value).ToString().Trim())
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append((p_oRds.Fields("VPNAME").Value).ToString().Trim())
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "SVC") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append((p_oRds.Fields("VXNAME").Value).ToString().Trim())
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append((p_oRds.Fields("VXNAME").Value).ToString().Trim())
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "CLIENT") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append((p_oRds.Fields("VCNAME").Value).ToString().Trim())
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append((p_oRds.Fields("VCNAME").Value).ToString().Trim())
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "HOSTID") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("HOSTID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("HOSTID").Value)
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "PARTID") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("PARTNERID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("PARTNERID").Value)
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "USERID") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("USERID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("USERID").Value)
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "UTIL") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        ' UTIL and AUDITUTIL append the id in braces after the label, so ID U1
                        ' with LABEL "N - P" gives "N - P {U1}". SVCFUNC and SVCTRS show LABEL
                        ' alone because it already contains the id in parentheses.
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("LABEL").Value)
                        p_oXmlResp.Append(" {")
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append("}")
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "AUDITUTIL") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("LABEL").Value)
                        p_oXmlResp.Append(" {")
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append("}")
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "SVCFUNC") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("LABEL").Value)
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    ElseIf String.Compare(p_strTypeMenu, "SVCTRS") = 0 Then
                        p_oXmlResp.Append("<item id=""")
                        p_oXmlResp.Append(p_oRds.Fields("ID").Value)
                        p_oXmlResp.Append(""">")
                        p_oXmlResp.Append("<label><![CDATA[")
                        p_oXmlResp.Append(p_oRds.Fields("LABEL").Value)
                        p_oXmlResp.Append("]]></label>")
                        p_oXmlResp.Append("</item>")
                    End If
                    p_oRds.MoveNext()
                End While
            End If

            ' <select> is closed even when no rows were returned, so func, type and openerformname
            ' are always present.
            p_oXmlResp.Append("</select>")
            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

            ImplLstSelectMenu = p_oXmlResp.ToString()

        Catch p_oErr As Exception

            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[27006]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27006]" & p_oErr.Message)
            End If

        Finally
            p_strSql = Nothing
            p_strSqlCount = Nothing
            p_strGivenFunc = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one EBICS contract by VP name and alias, with the same visibility rule as
    ''' ImplGenEbicsInitLetter. It copies the alias, user id and contract triple onto a
    ''' SERVERCOMLib.Ebics object along with the duplicate and computer names, then calls InitCntr.
    ''' With no match, InitCntr is not called and no error is raised.
    ''' </summary>
    Public Sub ImplInitCert(ByVal p_strVpname As String, ByVal p_strAlias As String)
        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oEbics As SERVERCOMLib.Ebics = New SERVERCOMLib.EbicsClass
        Dim p_strSql As New System.Text.StringBuilder("", 1024)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction du SQL pour recuperer les informations EBICS
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                p_strSql.Append(" select EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from EBICSMD ")
                p_strSql.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE EBICSMD.VPNAME <> '$AA$' AND EBICSMD.VCNAME <> '$AA$'")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            Else
                p_strSql.Append(" select EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from WMRIGHTENTITY,")
                Call m_AddCloison(p_strSql)
                p_strSql.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE ")
                p_strSql.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_strSql.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            End If
            p_oCmd.CommandText = p_strSql.ToString()
            p_oRds = p_oCmd.Execute

            If Not p_oRds.EOF Then

                If p_oRds.Fields("ALIAS").Value Is System.DBNull.Value Then
                    p_oEbics.Alias = ""
                Else
                    p_oEbics.Alias = (p_oRds.Fields("ALIAS").Value).ToString().Trim()
                End If

                If p_oRds.Fields("USERID").Value Is System.DBNull.Value Then
                    p_oEbics.UserID = ""
                Else
                    p_oEbics.UserID = (p_oRds.Fields("USERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VPNAME").Value Is System.DBNull.Value Then
                    p_oEbics.EntityName = ""
                Else
                    p_oEbics.EntityName = (p_oRds.Fields("VPNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VXNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ServiceName = ""
                Else
                    p_oEbics.ServiceName = (p_oRds.Fields("VXNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VCNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ClientName = ""
                Else
                    p_oEbics.ClientName = (p_oRds.Fields("VCNAME").Value).ToString().Trim()
                End If

                p_oEbics.DuplicataName = Duplicata_Name
                p_oEbics.ComputerName = Computer_Name

                p_oEbics.InitCntr()

            End If
            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception

            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)

            ' Errors whose HResult is -2147467260 are rethrown as the same exception after the
            ' database objects are freed; every other error is wrapped with [27008]. ImplResetCert
            ' follows the same rule, and ImplGenNewCert does not.
            If p_oErr.HResult = -2147467260 Then
                Throw p_oErr
            Else
                If Not WriteStackTrace Then
                    WriteStackTrace = True
                    RaiseComException("[27008]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
                Else
                    RaiseComException("[27008]" & p_oErr.Message)
                End If
            End If
        Finally
            p_oEbics = Nothing
            p_strSql = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Same lookup and property assignments as ImplInitCert, but it ends with ResetCert instead of
    ''' InitCntr. Errors use [27009], with the same HResult passthrough.
    ''' </summary>
    Public Sub ImplResetCert(ByVal p_strVpname As String, ByVal p_strAlias As String)
        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oEbics As SERVERCOMLib.Ebics = New SERVERCOMLib.EbicsClass
        Dim p_strSql As New System.Text.StringBuilder("", 1024)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction du SQL pour recuperer les informations EBICS
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                p_strSql.Append(" select EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from EBICSMD ")
                p_strSql.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE EBICSMD.VPNAME <> '$AA$' AND EBICSMD.VCNAME <> '$AA$'")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            Else
                p_strSql.Append(" select EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME,EBICSMD.VXNAME,EBICSMD.VCNAME")
                p_strSql.Append(" from WMRIGHTENTITY,")
                Call m_AddCloison(p_strSql)
                p_strSql.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE ")
                p_strSql.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_strSql.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            End If
            p_oCmd.CommandText = p_strSql.ToString()
            p_oRds = p_oCmd.Execute

            If Not p_oRds.EOF Then


                If p_oRds.Fields("ALIAS").Value Is System.DBNull.Value Then
                    p_oEbics.Alias = ""
                Else
                    p_oEbics.Alias = (p_oRds.Fields("ALIAS").Value).ToString().Trim()
                End If

                If p_oRds.Fields("USERID").Value Is System.DBNull.Value Then
                    p_oEbics.UserID = ""
                Else
                    p_oEbics.UserID = (p_oRds.Fields("USERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VPNAME").Value Is System.DBNull.Value Then
                    p_oEbics.EntityName = ""
                Else
                    p_oEbics.EntityName = (p_oRds.Fields("VPNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VXNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ServiceName = ""
                Else
                    p_oEbics.ServiceName = (p_oRds.Fields("VXNAME").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VCNAME").Value Is System.DBNull.Value Then
                    p_oEbics.ClientName = ""
                Else
                    p_oEbics.ClientName = (p_oRds.Fields("VCNAME").Value).ToString().Trim()
                End If

                p_oEbics.DuplicataName = Duplicata_Name
                p_oEbics.ComputerName = Computer_Name

                p_oEbics.ResetCert()

            End If
            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception

            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)

            If p_oErr.HResult = -2147467260 Then
                Throw p_oErr
            Else
                If Not WriteStackTrace Then
                    WriteStackTrace = True
                    RaiseComException("[27009]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
                Else
                    RaiseComException("[27009]" & p_oErr.Message)
                End If
            End If
        Finally
            p_oEbics = Nothing
            p_strSql = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Same lookup as ImplInitCert, but selecting only PARTNERID, USERID, ALIAS and VPNAME. The
    ''' object also receives Dsn_App, and GenNewCert is called with 0. There is no HResult
    ''' passthrough: every error is wrapped with [27010].
    ''' </summary>
    Public Sub ImplGenNewCert(ByVal p_strVpname As String, ByVal p_strAlias As String)

        Dim p_oEbics As SERVERCOMLib.Ebics = New SERVERCOMLib.EbicsClass
        Dim p_strSql As New System.Text.StringBuilder("", 1024)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Construction du SQL pour recuperer les informations EBICS
            '---------------------------------------------------------------------------
            If Entity_Name = "$AA$" Then
                p_strSql.Append(" select EBICSUSERS_DEM.PARTNERID,EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME")
                p_strSql.Append(" from EBICSMD ")
                p_strSql.Append(" LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE EBICSMD.VPNAME <> '$AA$' AND EBICSMD.VCNAME <> '$AA$'")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            Else
                p_strSql.Append(" select EBICSUSERS_DEM.PARTNERID,EBICSUSERS_DEM.USERID,EBICSMD.ALIAS,EBICSMD.VPNAME")
                p_strSql.Append(" from WMRIGHTENTITY,")
                Call m_AddCloison(p_strSql)
                p_strSql.Append(" ,EBICSMD LEFT OUTER JOIN EBICSUSERS_DEM ON EBICSUSERS_DEM.VPNAME = EBICSMD.VPNAME AND {fn rtrim(EBICSUSERS_DEM.ALIAS)} = {fn rtrim(EBICSMD.ALIAS)}")
                p_strSql.Append(" WHERE ")
                p_strSql.Append(" WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME")
                p_strSql.Append(" AND WMRIGHTENTITY.PROTOCOLE = 268435456")
                p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
                p_strSql.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                p_strSql.Append(" AND EBICSMD.ALIAS = '")
                p_strSql.Append(p_strAlias.Replace("'", "''"))
                p_strSql.Append("'")
                p_strSql.Append(" AND EBICSMD.VPNAME = '")
                p_strSql.Append(p_strVpname.Replace("'", "''"))
                p_strSql.Append("'")
            End If
            p_oCmd.CommandText = p_strSql.ToString()
            p_oRds = p_oCmd.Execute

            If Not p_oRds.EOF Then

                If p_oRds.Fields("ALIAS").Value Is System.DBNull.Value Then
                    p_oEbics.Alias = ""
                Else
                    p_oEbics.Alias = (p_oRds.Fields("ALIAS").Value).ToString().Trim()
                End If

                If p_oRds.Fields("USERID").Value Is System.DBNull.Value Then
                    p_oEbics.UserID = ""
                Else
                    p_oEbics.UserID = (p_oRds.Fields("USERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("PARTNERID").Value Is System.DBNull.Value Then
                    p_oEbics.PartnerID = ""
                Else
                    p_oEbics.PartnerID = (p_oRds.Fields("PARTNERID").Value).ToString().Trim()
                End If

                If p_oRds.Fields("VPNAME").Value Is System.DBNull.Value Then
                    p_oEbics.EntityName = ""
                Else
                    p_oEbics.EntityName = (p_oRds.Fields("VPNAME").Value).ToString().Trim()
                End If

                p_oEbics.DuplicataName = Duplicata_Name
                p_oEbics.ComputerName = Computer_Name
                p_oEbics.Dsn = Dsn_App

                p_oEbics.GenNewCert(0)

            End If
            p_oRds.Close()
            p_oRds = Nothing
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception

            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27010]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27010]" & p_oErr.Message)
            End If
        Finally
            p_oEbics = Nothing
            p_strSql = Nothing
        End Try

    End Sub

    '********************************************************************************
    ' Retourne un objet XML listant les contrats en fonction de l utilisateur de la lice
    '********************************************************************************
    Public Function ImplLstContractAccessAFrd(ByVal p_strVuName As String, _
                    ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, _
                    Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", _
                    Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strVisitPage As String = "") As String


        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oXmlResp As New System.Text.StringBuilder("", 1024)
        ' Works like ImplLstContractAccess but for the context entity only. Grants come from
        ' AFRIGHTUSER instead of WMRIGHTUSER, there is no <lstent>, and the user list is that of
        ' Entity_Name. Contracts must belong to Entity_Name and have VCNAME equal to it or to one
        ' of its AFGRPENTLIST entries. They also need CONTRACTMODE 0 and a service whose
        ' CAT_SERVICE is in the fixed list. The XML shape, paging and checked-state logic are
        ' otherwise the same as ImplLstContractAccess.
        Dim p_strSqlCount As New System.Text.StringBuilder("", 256)
        Dim p_strSql As New System.Text.StringBuilder("", 256)
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_oRds As ADODB.Recordset = Nothing

        '---------------------------------------------------------------------------
        ' Variables pour la réaction en chaine
        '---------------------------------------------------------------------------
        Dim p_oVAlues As System.Array = Nothing
        Dim r As Integer
        Dim p_strsql_SvcCat As New System.Text.StringBuilder("", 256)
        Dim p_strListval As New System.Text.StringBuilder("", 1024)
        ' Holds the affiliated-entity condition once. It is appended identically to the count,
        ' list and encoded selection queries, so all three address the same rows.
        Dim p_strSelCond As New System.Text.StringBuilder("", 256)

        ImplLstContractAccessAFrd = ""

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '---------------------------------------------------------------------------
            ' Mise ? jour des combo d'utilisateur enregistr? 
            ' dans le contexte de la lice et de l'utilisateur relie a une liste de contrats
            '---------------------------------------------------------------------------
            p_oXmlResp.Append(m_LstUsr(Entity_Name, p_oCmd))

            ' Quotes are doubled once, and the result is reused in the count, list and selection
            ' queries.
            p_strVuName = Replace(p_strVuName, "'", "''")

            '---------------------------------------------------------------------------
            ' DBBX-49913 20081003 ajout du lien entre les entite d', filles
            ' condition sur la vue des entites afiliees
            '---------------------------------------------------------------------------
            p_strSelCond.Append(" AND (WMRIGHTENTITY.VCNAME = '")
            ' Example with context entity P: VCNAME equals 'P', or VCNAME is one of the VPNAME
            ' values of AFGRPENTLIST rows whose VPNAMEPRINCI is P.
            p_strSelCond.Append(Entity_Name)
            p_strSelCond.Append("' OR WMRIGHTENTITY.VCNAME IN (SELECT VPNAME FROM AFGRPENTLIST WHERE VPNAMEPRINCI = '")
            p_strSelCond.Append(Entity_Name)
            p_strSelCond.Append("')) ")

            '---------------------------------------------------------------------------
            ' Construction de la premiere requete SQL (compter le nbre d'elements)
            '---------------------------------------------------------------------------
            p_strSqlCount.Append(" select COUNT(*) AS NUMELMNT from WMRIGHTENTITY LEFT OUTER JOIN AFRIGHTUSER ON AFRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND AFRIGHTUSER.VUNAME = '")
            p_strSqlCount.Append(p_strVuName)
            p_strSqlCount.Append("' where ")
            p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strSqlCount.Append(Entity_Name)
            p_strSqlCount.Append("'")
            p_strSqlCount.Append(p_strSelCond.ToString())
            ' The service filter is repeated verbatim in the list query, the selection query and
            ' ImplSetContractAccessAFrd's inserts. Changing the category list in only one place
            ' would make counts, pages and saved grants disagree.
            p_strSqlCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.VXNAME IN (SELECT VXNAME FROM SRVC WHERE CAT_SERVICE IN (4,5,6,7,11,12))")

            '---------------------------------------------------------------------------
            ' Construction de la deuxieme requete SQL (extraction des valeurs)
            '---------------------------------------------------------------------------
            p_strSql.Append(" select WMRIGHTENTITY.WMREID,WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.VCNAME,ICAPI_CNT.LIBELLE,WMRIGHTENTITY.PROTOCOLE,WMRIGHTENTITY.CONTRACTMODE, CASE WHEN AFRIGHTUSER.WMREID IS NULL THEN 0 ELSE 1 END AS ACC from WMRIGHTENTITY ")
            p_strSql.Append(" LEFT OUTER JOIN ICAPI_CNT ON ICAPI_CNT.VPNAME = WMRIGHTENTITY.VPNAME AND ICAPI_CNT.VXNAME = WMRIGHTENTITY.VXNAME AND CAST(ICAPI_CNT.VCNAME AS CHAR(8)) = CAST(WMRIGHTENTITY.VCNAME AS CHAR(8)) AND ICAPI_CNT.PROTOCOLE = WMRIGHTENTITY.PROTOCOLE ")
            p_strSql.Append(" LEFT OUTER JOIN AFRIGHTUSER ON AFRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND AFRIGHTUSER.VUNAME = '")
            p_strSql.Append(p_strVuName)
            p_strSql.Append("' where ")
            p_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strSql.Append(Entity_Name)
            p_strSql.Append("'")
            p_strSql.Append(p_strSelCond.ToString())
            p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.VXNAME IN (SELECT VXNAME FROM SRVC WHERE CAT_SERVICE IN (4,5,6,7,11,12))")
            p_strSql.Append(" ORDER BY WMRIGHTENTITY.VPNAME ASC,WMRIGHTENTITY.VXNAME ASC,WMRIGHTENTITY.VCNAME ASC,WMRIGHTENTITY.PROTOCOLE ASC")

            '----------------------------------------------------------------------
            ' reaction en chaine
            '-----------------------------------------------------------------------
            p_oXmlResp.Append("<values>")
            p_oXmlResp.Append("<nb_ref><![CDATA[")
            p_oXmlResp.Append(p_strNbRef)
            p_oXmlResp.Append("]]></nb_ref>")
            p_oXmlResp.Append("<nb_ref_rmv><![CDATA[")
            p_oXmlResp.Append(p_strNbRefRmv)
            p_oXmlResp.Append("]]></nb_ref_rmv>")
            p_oXmlResp.Append("<nb_ref_all><![CDATA[")
            p_oXmlResp.Append(p_NbRefAll.Trim())
            p_oXmlResp.Append("]]></nb_ref_all>")
            p_oXmlResp.Append("<nb_ref_rq><![CDATA[")
            p_strsql_SvcCat.Append("select WMRIGHTENTITY.WMREID from WMRIGHTENTITY LEFT OUTER JOIN AFRIGHTUSER ON AFRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID AND AFRIGHTUSER.VUNAME = '")
            p_strsql_SvcCat.Append(p_strVuName)
            p_strsql_SvcCat.Append("' where")
            p_strsql_SvcCat.Append(" WMRIGHTENTITY.WMVPNAME = '")
            p_strsql_SvcCat.Append(Entity_Name)
            p_strsql_SvcCat.Append("'")
            p_strsql_SvcCat.Append(p_strSelCond.ToString())
            p_strsql_SvcCat.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.VXNAME IN (SELECT VXNAME FROM SRVC WHERE CAT_SERVICE IN (4,5,6,7,11,12))")
            ' As in ImplLstContractAccess, the selection query is encoded into nb_ref_rq. Here it
            ' already contains the affiliated-entity and service filters, so
            ' ImplSetContractAccessAFrd's goAsyncMode call works on the same set.
            p_oXmlResp.Append(TxtToBase64Enc(p_strsql_SvcCat.ToString()))
            p_oXmlResp.Append("]]></nb_ref_rq>")
            p_oXmlResp.Append("</values>")
            p_oXmlResp.Append(GetPagination(p_strCurrentPage, p_strPageSize, p_strSqlCount.ToString(), p_oCmd))
            p_oCmd.CommandText = p_strSql.ToString()
            p_strSql.Remove(0, p_strSql.Length)
            p_oRds = p_oCmd.Execute

            '------------------------------------------------------------------------------
            ' Transformation du résultat (JEU D'enregistrements) en format XML
            '------------------------------------------------------------------------------
            If Not p_oRds.EOF Then

                '------------------------------------------------------------------------------
                ' Deplacement ? la page de données souhaitée
                '------------------------------------------------------------------------------
                ' le paramétre p_strCurrentPage contient le numéro de page
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Same recordset paging as ImplLstContractAccess: Move((page - 1) × size),
                    ' then GetRows(size).
                    p_oRds.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    'le curseur doit rester cote serveur (autre instruction pour nombre page, sinon erreur au deuxieme appel)
                    p_oVAlues = p_oRds.GetRows(CInt(p_strPageSize))
                Else
                    'le curseur doit rester cote serveur (autre instruction pour nombre page, sinon erreur au deuxieme appel)
                    p_oVAlues = p_oRds.GetRows(CInt(p_strPageSize))
                End If

                p_oRds.Close()
                p_oRds = Nothing

                p_oXmlResp.Append("<cont>")

                ' Builds the same comma-separated <reflist> of this page's WMREIDs that
                ' ImplSetContractAccessAFrd reads back as REFLIST.
                For r = 0 To p_oVAlues.GetLength(1) - 1

                    If r = 0 Then
                        p_strListval.Append(p_oVAlues.GetValue(0, r))
                    Else
                        p_strListval.Append(",")
                        p_strListval.Append(p_oVAlues.GetValue(0, r))
                    End If

                    p_oXmlResp.Append("<row a=""")

                    '---------------------------------------------------------------------------------
                    ' Construction flux XML en retour
                    '---------------------------------------------------------------------------------
                    '+ If s il y a deja un historique, <a> prend la valeur qui est dans le flux de <get>
                    '+ Sinon, <a> sera remis a 0 si le contrat est deja visite, si non il a ete suprimee
                    '- n1:variable suivante.
                    '+ Si le graphique est coche, <a> sera a 1 si non 0.
                    If String.Compare(p_oVAlues.GetValue(7, r).ToString(), "0") = 0 AndAlso Not String.IsNullOrEmpty(p_strCurrentPage) Then

                        If m_HasId(p_strNbRefRmv, p_oVAlues.GetValue(0, r).ToString()) Then
                            p_oXmlResp.Append("0")
                        ElseIf p_strVisitPage.Contains("(" & p_strCurrentPage & ")") Then
                            p_oXmlResp.Append("1")
                        Else
                            p_oXmlResp.Append("0")
                        End If
                    Else
                        p_oXmlResp.Append(p_oVAlues.GetValue(7, r))
                    End If

                    p_oXmlResp.Append(""">")

                    p_oXmlResp.Append("<id>")
                    p_oXmlResp.Append(p_oVAlues.GetValue(0, r))
                    p_oXmlResp.Append("</id>")
                    p_oXmlResp.Append("<vpname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(1, r))
                    p_oXmlResp.Append("]]></vpname>")
                    p_oXmlResp.Append("<vxname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(2, r))
                    p_oXmlResp.Append("]]></vxname>")
                    p_oXmlResp.Append("<vcname><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(3, r))
                    p_oXmlResp.Append("]]></vcname>")
                    p_oXmlResp.Append("<lib><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(4, r))
                    p_oXmlResp.Append("]]></lib>")
                    p_oXmlResp.Append("<ptc><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(5, r))
                    p_oXmlResp.Append("]]></ptc>")
                    p_oXmlResp.Append("<mode><![CDATA[")
                    p_oXmlResp.Append(p_oVAlues.GetValue(6, r))
                    p_oXmlResp.Append("]]></mode>")
                    p_oXmlResp.Append("</row>")

                Next
                p_oXmlResp.Append("<reflist>")
                p_oXmlResp.Append(p_strListval.ToString())
                p_oXmlResp.Append("</reflist>")
                p_oXmlResp.Append("</cont>")


            Else
                p_oRds = Nothing
            End If
            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

            ImplLstContractAccessAFrd = p_oXmlResp.ToString()

        Catch p_oErr As Exception
            FreeDbContext(p_oRds, p_oCmd, p_oCnx, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27011]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27011]" & p_oErr.Message)
            End If
        Finally
            If Not p_oVAlues Is Nothing Then
                Array.Clear(p_oVAlues, 0, p_oVAlues.Length)
                p_oVAlues = Nothing
            End If
            p_strSqlCount = Nothing
            p_strSql = Nothing
            p_strsql_SvcCat = Nothing
            p_strListval = Nothing
            p_strSelCond = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves grants in AFRIGHTUSER inside one transaction, with the same ADDACT rules as
    ''' ImplSetContractAccess. The differences are in scope. Every insert is limited to contracts of
    ''' Entity_Name with CONTRACTMODE 0, the fixed service categories and the affiliated-entity
    ''' condition, with no $AA$ or flag alternative. ALL and NONE delete every AFRIGHTUSER row of
    ''' the user.
    ''' </summary>
    Public Sub ImplSetContractAccessAFrd(ByVal p_strVuname As String, ByRef p_arrValues As REQUESTDATA)

        '---------------------------------------------------------------------------
        ' Variables pour la construction et l execution des requetes SQL
        '---------------------------------------------------------------------------
        Dim p_oCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim p_oCmd As ADODB.Command = New ADODB.CommandClass
        Dim p_strSql As New System.Text.StringBuilder("", 512)

        '---------------------------------------------------------------------------
        ' Variables pour la réaction en chaine
        '---------------------------------------------------------------------------
        Dim p_strListval() As String = Nothing
        Dim p_strListvalPst As New System.Text.StringBuilder("", 3072)
        Dim p_strNbRef As String = ""
        Dim p_strNbRefRmv As String = ""
        Dim p_strAddAct As String = ""
        Dim p_strSelCond As String = ""
        Dim p_strReflist As String = ""
        '------------------------------------------------------
        ' Variables pour la condition d entite filles DBBX-49913
        '------------------------------------------------------
        Dim p_strSelCondEnt As New System.Text.StringBuilder("", 256)
        'transaction
        Dim txID As Integer = 0

        Try
            '---------------------------------------------------------------------------
            ' Init de la cmd et de la connexion
            '---------------------------------------------------------------------------
            Me.InitCommand(p_oCmd, True)
            p_oCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_oCnx.Open(Dsn_Fi)
            InitConnection(p_oCnx)
            p_oCmd.ActiveConnection = p_oCnx

            '------------------------------------------------------
            ' DBBX-49913 20081003 ajout du lien entre les entite d', filles
            ' condition sur la vue des entites afiliees
            '------------------------------------------------------
            p_strSelCondEnt.Append(" AND (WMRIGHTENTITY.VCNAME = '")
            ' Built from Entity_Name before the transaction, this is the same condition as in
            ' ImplLstContractAccessAFrd, so inserted grants stay within the rows that method
            ' lists.
            p_strSelCondEnt.Append(Entity_Name)
            p_strSelCondEnt.Append("' OR WMRIGHTENTITY.VCNAME IN (SELECT VPNAME FROM AFGRPENTLIST WHERE VPNAMEPRINCI = '")
            p_strSelCondEnt.Append(Entity_Name)
            p_strSelCondEnt.Append("')) ")

            '----------------------------------------------------------------
            ' debut de la transaction 
            'DBBX-4931
            '----------------------------------------------------------------
            txID = p_oCnx.BeginTrans()

            '---------------------------------------------------------------------------
            ' detection status de la liste des ressources de toutes les pages cote front
            '---------------------------------------------------------------------------
            If p_arrValues("NB_REF") IsNot Nothing Then
                p_strNbRef = p_arrValues("NB_REF").ToString()
            End If

            If p_arrValues("NB_REF_RMV") IsNot Nothing Then
                p_strNbRefRmv = p_arrValues("NB_REF_RMV").ToString()
            End If

            If p_arrValues("NB_REF_ALL") IsNot Nothing Then
                p_strAddAct = p_arrValues("NB_REF_ALL").ToString()
            End If

            If p_arrValues("NB_REF_RQ") IsNot Nothing Then
                p_strSelCond = Base64ToTxtEnc(p_arrValues("NB_REF_RQ").ToString())
            End If

            If p_arrValues("REFLIST") IsNot Nothing Then
                p_strReflist = p_arrValues("REFLIST").ToString()
            End If


            '----------------------------------------------------------------------------------------------------
            ' reaction en chaine : recuperation liste des REFID des pages visitées pour un select all (filter)
            '----------------------------------------------------------------------------------------------------
            goAsyncMode(p_strAddAct, p_strSelCond, p_strNbRefRmv, p_strNbRef, p_strListvalPst, p_strListval, p_oCmd, "AFRIGHTUSER", "AFRIGHTUSER.WMREID")

            p_strVuname = Replace(p_strVuname, "'", "''")

            '---------------------------------------------------------------------------
            '   Lancement des requetes SQL pour NONE ou ALL
            '---------------------------------------------------------------------------
            If p_arrValues("ADDACT") Is Nothing OrElse String.IsNullOrEmpty(p_arrValues("ADDACT").ToString()) Then
                If String.Compare(p_strAddAct, "ALL") = 0 AndAlso Not String.IsNullOrEmpty(p_strSelCond) Then
                    ' m_IdList rejects a missing or malformed REFLIST before any statement runs on
                    ' this path, sending the call to [27012] with the transaction open.
                    p_strReflist = m_IdList(p_strReflist)

                    'on supprime d abord les anciennes donnees
                    p_strSql.Append(" DELETE FROM AFRIGHTUSER WHERE AFRIGHTUSER.WMREID in (")
                    ' Example: with REFLIST 4,9 the user's AFRIGHTUSER rows for 4 and 9 are
                    ' deleted, then re-inserted below only for ids passing every filter and absent
                    ' from p_strListvalPst.
                    p_strSql.Append(p_strReflist)
                    p_strSql.Append(") ")
                    p_strSql.Append(" AND AFRIGHTUSER.VUNAME = '")
                    p_strSql.Append(p_strVuname)
                    p_strSql.Append("'")

                    p_oCmd.CommandText = p_strSql.ToString()
                    p_strSql.Remove(0, p_strSql.Length)
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    'on rajoute les nouvelles donnees
                    p_strSql.Append(" INSERT INTO AFRIGHTUSER (VUNAME,WMREID) SELECT '")
                    p_strSql.Append(p_strVuname)
                    p_strSql.Append("',WMRIGHTENTITY.WMREID FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.WMREID in (")
                    p_strSql.Append(p_strReflist)
                    p_strSql.Append(") ")
                    ' The insert repeats the listing filters, so only contracts the AFrd list
                    ' could show are granted; p_strListvalPst then excludes the ids that
                    ' goAsyncMode returned.
                    p_strSql.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.VXNAME IN (SELECT VXNAME FROM SRVC WHERE CAT_SERVICE IN (4,5,6,7,11,12)) AND WMRIGHTENTITY.WMVPNAME='")
                    p_strSql.Append(Entity_Name)
                    p_strSql.Append("'")
                    p_strSql.Append(p_strSelCondEnt.ToString())

                    If (p_strListvalPst.Length) Then
                        p_strSql.Append(" and WMRIGHTENTITY.WMREID not in (")
                        p_strSql.Append(p_strListvalPst.ToString())
                        p_strSql.Append(")")
                    End If

                    p_oCmd.CommandText = p_strSql.ToString()
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            ElseIf String.Compare(p_arrValues("ADDACT").ToString, "ALL") = 0 Then
                'on supprime d abord les anciennes donnees
                p_strSql.Append(" DELETE FROM AFRIGHTUSER WHERE AFRIGHTUSER.VUNAME = '")
                ' ALL deletes every AFRIGHTUSER row of the user, including rows of other entities,
                ' before granting every contract in scope.
                p_strSql.Append(p_strVuname)
                p_strSql.Append("'")

                p_oCmd.CommandText = p_strSql.ToString()
                p_strSql.Remove(0, p_strSql.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                p_strSql.Append(" INSERT INTO AFRIGHTUSER (VUNAME,WMREID) SELECT '")
                p_strSql.Append(p_strVuname)
                p_strSql.Append("',WMRIGHTENTITY.WMREID FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.VXNAME IN (SELECT VXNAME FROM SRVC WHERE CAT_SERVICE IN (4,5,6,7,11,12)) AND WMRIGHTENTITY.WMVPNAME='")
                p_strSql.Append(Entity_Name)
                p_strSql.Append("'")
                p_strSql.Append(p_strSelCondEnt.ToString())
                p_oCmd.CommandText = p_strSql.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ElseIf String.Compare(p_arrValues("ADDACT").ToString, "NONE") = 0 Then
                'on supprime d abord les anciennes donnees
                p_strSql.Append(" DELETE FROM AFRIGHTUSER WHERE AFRIGHTUSER.VUNAME = '")
                p_strSql.Append(p_strVuname)
                p_strSql.Append("'")

                p_oCmd.CommandText = p_strSql.ToString()
                p_strSql.Remove(0, p_strSql.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            '----------------------------------------------------------------
            ' commit de la transaction
            'DBBX-4931
            '----------------------------------------------------------------
            p_oCnx.CommitTrans()

            p_oCmd = Nothing
            p_oCnx.Close()
            p_oCnx = Nothing

        Catch p_oErr As Exception
            Dim p_oRds As ADODB.Recordset = Nothing
            ' Same error handling as ImplSetContractAccess, with code [27012]; txID is nonzero
            ' once BeginTrans has run.
            FreeDbContext(p_oRds, p_oCmd, p_oCnx, txID)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27012]" & p_oErr.Message & "<!--" & p_oErr.StackTrace & "-->")
            Else
                RaiseComException("[27012]" & p_oErr.Message)
            End If
        Finally
            p_strSql = Nothing
            p_strListvalPst = Nothing
            p_strSelCondEnt = Nothing
        End Try

    End Sub

End Class
