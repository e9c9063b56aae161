Option Strict Off
Option Explicit On
Imports ADODB
Imports System.IO
Imports System.Text

''' <summary>
''' Creates, lists, edits, shows, deletes and bulk-imports rows of the ICS table for the current
''' entity (Entity_Name), using ADODB connections opened from Dsn_Fi. Every public entry point calls
''' IsMdtAccess with "MASTERMDTE" before it touches data. Rows are scoped by VPNAME, and the scope
''' is widened to attached entities when Entity_Type is 2. Request values arrive in REQUESTDATA
''' under form keys such as CREAN, COUNTRY, KEY, CODE, NNE, ID, USEDEFAULT, RPTLOGO and SUPLOGO.
''' Read results go back as XML text fragments. Each method reports errors through RaiseComException
''' with its own numeric tag.
''' </summary>
Public Class ImplIDCREANSEPA
    Inherits BASE

    Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Integer

    ''' <summary>
    ''' Only m_ImpIcsInDatabase reads this field, and only during an import. When it is 1, a
    ''' modification updates just USEDEFAULT and the modifying user, and a creation inserts a fixed
    ''' column list plus RANDOM. Any other value lets the hashtable keys decide the columns. It is
    ''' separate from the CTRLKEY status that ImplImport reads for the key check.
    ''' </summary>
    Private m_iCanUpdateCreaIcs As Short = 0 'Indicate if the entity corresponding to Crean,can update, create or delete ICS where this entity
    ''' <summary>
    ''' Write-only, so it has to be set before ImplImport runs for the restricted column sets to
    ''' apply.
    ''' </summary>
    Public WriteOnly Property SetCanUpdateCreaIcs() As Short
        Set(ByVal Value As Short)
            m_iCanUpdateCreaIcs = Value
        End Set
    End Property

    '--------------------------------------------------------------------------------
    ' Création d'un ICS (identifiant créancier SEPA)
    '--------------------------------------------------------------------------------
    Public Sub ImplCreate(ByRef p_oValues As REQUESTDATA)
        ' Inserts one ICS from the request values, then may clear the default flag on sibling rows
        ' and store the logo. Every statement runs on one command bound to one connection, so all
        ' of them share the transaction begun below.
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        ' One builder carries each statement in turn and is emptied between them; 4096 is only its
        ' starting capacity.
        Dim xSQL As New StringBuilder("", 4096)
        Dim strCrDate As String
        Dim strRandom As String
        Dim crDate As Date = New Date
        ' Used once to draw the RANDOM value. Together with the creation timestamp, that value
        ' lets the method find the IDICS of the row it has just inserted.
        Dim rndForRandom As System.Random = New Random
        Dim lTrans As Integer = 0
        Dim idIcs As Long = 0

        Try
            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)
            ' lTrans keeps the level returned by BeginTrans so the catch block can pass it to
            ' FreeDbContext when a later statement fails.
            lTrans = cnxSPDB.BeginTrans

            cmd.ActiveConnection = cnxSPDB

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                ' The access check runs inside the transaction, before any SQL built from the
                ' request is executed.
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' ---------- GENERATION DES DONNES VARIABLE ------------------------------------------------------------
            crDate = System.DateTime.Now
            ' Produces an ODBC timestamp escape of the form {ts 'yyyy-MM-dd HH:mm:ss'}, formatted
            ' with the invariant culture so the separators ignore regional settings. The same
            ' literal is later compared against DATE_TIME_CREA to find the new row, so it is built
            ' once and reused exactly as it is.
            strCrDate = crDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' GetHashCode And Integer.MaxValue clears the sign bit so Next never receives a
            ' negative bound. For example, a hash of -5 becomes 2147483643, and Next then returns
            ' a value from 0 to 2147483642. If the masked hash is 0, Next(0) returns 0.
            strRandom = rndForRandom.Next(rndForRandom.GetHashCode And Integer.MaxValue).ToString

            ' ---------- CREATION DU ICS ---------------------------------------------------------------------------
            xSQL.Append("INSERT INTO ICS (CREAN,VPNAME,COUNTRY,KEYCTRL,CODE,NNE,IDCREAN,USEDEFAULT,SOURCE,DATE_TIME_CREA,RANDOM,VUNAME_CREA,FULLVUNAME_CREA) values (")

            ' Each optional text value becomes either SQL null or an N'...' literal with single
            ' quotes doubled, so it's is written as N'it''s'. The order of the appended values
            ' must match the INSERT column list: CREAN, VPNAME, COUNTRY, KEYCTRL, CODE, NNE,
            ' IDCREAN, USEDEFAULT, SOURCE, DATE_TIME_CREA, RANDOM, VUNAME_CREA, FULLVUNAME_CREA.
            If p_oValues.Item("CREAN") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("CREAN").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            ' VPNAME is always the current entity, so the new ICS belongs to the caller's entity
            ' whatever CREAN holds.
            xSQL.Append("'")
            xSQL.Append(Me.Entity_Name)
            xSQL.Append("',")

            If p_oValues.Item("COUNTRY") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("COUNTRY").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            ' The request key KEY fills column KEYCTRL, and ID fills IDCREAN. m_ViewModif emits
            ' tags with these same names when it redisplays a row.
            If p_oValues.Item("KEY") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("KEY").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            If p_oValues.Item("CODE") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("CODE").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            If p_oValues.Item("NNE") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("NNE").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            If p_oValues.Item("ID") Is Nothing Then
                xSQL.Append("null,")
            Else
                xSQL.Append("N'")
                xSQL.Append(p_oValues.Item("ID").ToString.Replace("'", "''"))
                xSQL.Append("',")
            End If

            ' A missing USEDEFAULT stores 0. A present one goes through CInt, so "1" gives 1, and
            ' non-numeric text makes CInt throw, which sends the method to its catch block.
            If p_oValues.Item("USEDEFAULT") Is Nothing Then
                xSQL.Append("0,")
            Else
                xSQL.Append(CInt(p_oValues.Item("USEDEFAULT").ToString).ToString)
                xSQL.Append(",")
            End If

            'Source = 0 si l'ICS est cree et ensuite migre
            'Source = 1 si l'ICS est migre et ensuite cree
            If p_oValues.Item("NNE") Is Nothing OrElse _
               String.IsNullOrEmpty(p_oValues.Item("NNE").ToString) OrElse _
               String.Compare(p_oValues.Item("NNE").ToString, p_oValues.Item("ID").ToString) = 0 Then
                ' SOURCE is 0 when NNE is missing, empty or identical to ID, and 1 otherwise. For
                ' example, NNE "A" with ID "B" gives 1, while NNE "B" with ID "B" gives 0.
                ' m_CtrlIcs applies the same rule during imports.
                xSQL.Append("0")
            Else
                xSQL.Append("1")
            End If
            xSQL.Append(",")

            ' The timestamp and the random number are written unquoted: strCrDate already carries
            ' its own {ts '...'} delimiters, and strRandom is a plain integer.
            xSQL.Append(strCrDate)
            xSQL.Append(",")
            xSQL.Append(strRandom)

            xSQL.Append(",'")
            xSQL.Append(Me.User_Name)

            xSQL.Append("',N'")
            xSQL.Append(Me.FullUser_Name.Replace("'", "''"))
            xSQL.Append("')")

            cmd.CommandText = xSQL.ToString
            ' adExecuteNoRecords tells ADO that the statement returns no rows, so no recordset is
            ' built.
            cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            xSQL.Remove(0, xSQL.Length)
            ' The INSERT gives no key back, so when the new ICS is the default, its IDICS is
            ' looked up by the exact DATE_TIME_CREA and RANDOM pair written above. The random
            ' number keeps apart two inserts made in the same second. Every other ICS with the
            ' same CREAN then loses its default flag, which leaves the new row as the only default
            ' for that creditor.
            If Not p_oValues.Item("USEDEFAULT") Is Nothing AndAlso _
               String.Compare(p_oValues.Item("USEDEFAULT").ToString, "1") = 0 Then
                'Tous les autres ICS n'ont pas l'attribut par défaut
                xSQL.Append("SELECT IDICS FROM ICS WHERE DATE_TIME_CREA = ")
                xSQL.Append(strCrDate)
                xSQL.Append(" AND RANDOM = ")
                xSQL.Append(strRandom)
                cmd.CommandText = xSQL.ToString
                ' Reads Fields(0) of the first returned row. If no row matched, this read fails
                ' and the whole creation ends in the catch block.
                idIcs = cmd.Execute().Fields(0).Value

                xSQL.Remove(0, xSQL.Length)
                xSQL.Append("UPDATE ICS SET USEDEFAULT = 0 WHERE CREAN = N'")
                xSQL.Append(p_oValues.Item("CREAN").ToString.Replace("'", "''"))
                xSQL.Append("' AND IDICS <> ")
                xSQL.Append(idIcs.ToString)

                cmd.CommandText = xSQL.ToString
                ' The text is cleared once it is copied into CommandText, so the logo block below
                ' starts from an empty builder.
                xSQL.Remove(0, xSQL.Length)
                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            'Modif ICSLOGO
            If p_oValues.Item("SUPLOGO") Is Nothing OrElse _
                    String.Compare(p_oValues.Item("SUPLOGO").ToString, "DEL") <> 0 Then
                ' The logo is stored only when SUPLOGO is not "DEL" and RPTLOGO is present. idIcs
                ' is reused if the default step already fetched it; otherwise it is fetched here
                ' the same way.
                If Not p_oValues.Item("RPTLOGO") Is Nothing Then
                    If idIcs = 0 Then
                        xSQL.Append("SELECT IDICS FROM ICS WHERE DATE_TIME_CREA = ")
                        xSQL.Append(strCrDate)
                        xSQL.Append(" AND RANDOM = ")
                        xSQL.Append(strRandom)
                        cmd.CommandText = xSQL.ToString
                        idIcs = cmd.Execute().Fields(0).Value

                        xSQL.Remove(0, xSQL.Length)
                    End If
                    ' The UPDATE also requires VUNAME_CREA to be the current user and VPNAME to be
                    ' the current entity. The INSERT above wrote both values, so the row just
                    ' created matches.
                    xSQL.Append("UPDATE ICS SET ICSLOGO = ? WHERE IDICS = ")
                    xSQL.Append(idIcs)
                    xSQL.Append(" AND VUNAME_CREA = '")
                    xSQL.Append(Me.User_Name)
                    xSQL.Append("'")
                    xSQL.Append(" AND VPNAME = '")
                    xSQL.Append(Me.Entity_Name)
                    xSQL.Append("'")
                    cmd.CommandText = xSQL.ToString
                    ' The logo text, with each * replaced by +, is bound to the ? placeholder as
                    ' an adBinary parameter whose declared size is the largest Integer.
                    ' ImplGetIcsLogo later reads the column back as text and decodes it as Base64.
                    cmd.Parameters.Append(cmd.CreateParameter("ICSLOGO", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, 2147483647, p_oValues.Item("RPTLOGO").ToString.Replace("*", "+")))
                    cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    xSQL.Remove(0, xSQL.Length)
                    ' The parameter is removed after execution so the Command can run later
                    ' statements that have no placeholder.
                    cmd.Parameters.Delete("ICSLOGO")
                End If
            End If

            ' The commit happens only after the insert, the default reset and the logo update have
            ' all succeeded. An exception before this point leaves the open work to FreeDbContext
            ' together with the saved transaction level.
            cnxSPDB.CommitTrans()
            cmd = Nothing
            cnxSPDB.Close()
            cnxSPDB = Nothing
        Catch e As Exception
            ' No recordset is open at this point, so an empty reference is passed.
            Dim oLstFields As ADODB.Recordset = Nothing
            FreeDbContext(oLstFields, cmd, cnxSPDB, lTrans)
            ' The first error reported includes the stack trace inside an HTML comment marker and
            ' sets WriteStackTrace. Once the flag is set, later errors carry only the message. The
            ' [60000] prefix marks errors raised by ImplCreate.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60000]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60000]" & e.Message)
            End If
        Finally
            xSQL = Nothing
            crDate = Nothing
            rndForRandom = Nothing
            strCrDate = Nothing
            strRandom = Nothing
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    'Récupération de la liste des ICS déclarés en DB
    '--------------------------------------------------------------------------------
    Public Function ImplList(ByVal p_strCurrentPage As String, _
                             ByVal p_strPageSize As String, _
                             Optional ByVal p_strNbRef As String = "", _
                             Optional ByVal p_strNbRefRmv As String = "", _
                             Optional ByVal p_NbRefAll As String = "", _
                             Optional ByVal p_strWhere As String = "") As String
        ' Builds the XML for one page of the ICS list. It contains a <values> block that echoes
        ' the selection state, the pagination block from GetPagination, and a <lstics> block with
        ' one <row> per ICS. The method only reads data, and the transaction it opens is rolled
        ' back at the end.
        Dim xml As New StringBuilder("", 4096)
        Dim xSQLCount As New StringBuilder("", 1024)
        Dim xSQLRows As New StringBuilder("", 1024)
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim oLstFields As ADODB.Recordset = Nothing
        Dim btRows As System.Array
        Dim i As Integer
        Dim bViewListForAll As Boolean
        Dim bViewListForMe As Boolean
        Dim xTemp As New StringBuilder("", 256)
        Dim lTrans As Integer = 0
        ImplList = ""

        Try
            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)

            cmd.ActiveConnection = cnxSPDB

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' ---------- CONTROLE DES MODES D'AFFICHAGE  ------------------------------------------------------------
            OptionViewList("MANDATFR", "2", Me.Entity_Name, cmd, bViewListForAll, bViewListForMe)

            ' OptionViewList sets bViewListForAll and bViewListForMe for the "MANDATFR" list. When
            ' the list is visible to all and Dsn_FiType is 1, the connection reads uncommitted
            ' data. The level is set before BeginTrans below, so the transaction uses it.
            If bViewListForAll AndAlso (Dsn_FiType = 1) Then
                cnxSPDB.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            ' When bViewListForMe is set and no page size is given, the method returns only a
            ' pagination block. That block is computed from a query whose NUMELMNT is 0, with a
            ' page size of 20, and no ICS rows are read. The FROM DUAL form of the query is used
            ' when Dsn_FiType is not 1.
            If bViewListForMe AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                xml.Append(GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), cmd, ""))
                cmd = Nothing
                cnxSPDB.Close()
                cnxSPDB = Nothing
                Return xml.ToString
            End If

            ' Any other call without a page size falls back to 20 rows per page.
            If String.IsNullOrEmpty(p_strPageSize) Then
                p_strPageSize = "20"
            End If

            ' This transaction is opened only for reading and is rolled back once the rows have
            ' been read.
            lTrans = cnxSPDB.BeginTrans

            ' The entity filter is placed in front of the caller's p_strWhere, so any extra
            ' condition passed in must begin with its own connector, such as AND. With Entity_Type
            ' 2, the filter also accepts ICS owned by entities whose ATTACH_ENTITY is the current
            ' entity.
            If Me.Entity_Type = 2 Then
                p_strWhere = " ( ICS.VPNAME = '" & Me.Entity_Name & "' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '" & Me.Entity_Name & "')) " & p_strWhere
            Else
                p_strWhere = " ICS.VPNAME = '" & Me.Entity_Name & "' " & p_strWhere
            End If

            ' ---------- CONSTRUCTION DE LA REQUETE SQL POUR LA PAGINATION -----------------------------------------
            xSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM ICS")
            ' The count query and the row query use the same join and filter, so the page count
            ' agrees with the rows shown.
            xSQLCount.Append(" LEFT OUTER JOIN ENTITE ON ICS.CREAN = ENTITE.VPNAME")
            xSQLCount.Append(" WHERE ")
            xSQLCount.Append(p_strWhere)

            ' ---------- CONSTRUCTION DE LA REQUETE SQL ------------------------------------------------------------
            xSQLRows.Append("SELECT ICS.IDICS,ICS.COUNTRY,ICS.KEYCTRL,ICS.CODE,ICS.IDCREAN,ENTITE.NOM,ICS.SOURCE,ICSCNT.CNT,ICS.VPNAME")
            xSQLRows.Append(" FROM ICS ")
            xSQLRows.Append(" LEFT OUTER JOIN ENTITE ON ICS.CREAN = ENTITE.VPNAME")
            ' ICSCNT is joined on both IDICS and VPNAME. When no ICSCNT row matches, CNT comes
            ' back null and is written as an empty <cnt>.
            xSQLRows.Append(" LEFT OUTER JOIN ICSCNT ON ICS.IDICS = ICSCNT.IDICS AND ICS.VPNAME = ICSCNT.VPNAME")
            xSQLRows.Append(" WHERE ")
            xSQLRows.Append(p_strWhere)

            ' ---------- CONSTRUCTION DU XML DE RETOUR -------------------------------------------------------------
            xml.Append("<values>")
            ' The three nb_ref values are echoed unchanged inside CDATA so the page can post them
            ' back. ImplDel reads them as NB_REF, NB_REF_RMV and NB_REF_ALL.
            xml.Append("<nb_ref><![CDATA[")
            xml.Append(p_strNbRef)
            xml.Append("]]></nb_ref>")

            xml.Append("<nb_ref_rmv><![CDATA[")
            xml.Append(p_strNbRefRmv)
            xml.Append("]]></nb_ref_rmv>")

            xml.Append("<nb_ref_all><![CDATA[")
            xml.Append(p_NbRefAll.Trim)
            xml.Append("]]></nb_ref_all>")

            xml.Append("<nb_ref_rq><![CDATA[")
            ' nb_ref_rq carries a query that returns the IDICS of every ICS matching the current
            ' filter, encoded with TxtToBase64Enc. When NB_REF_ALL is "ALL", ImplDel passes
            ' NB_REF_RQ through Base64ToTxtEnc and places the result inside IDICS IN (...).
            xTemp.Append("SELECT IDICS AS NUMELMNT FROM ICS WHERE VPNAME = '")
            xTemp.Append(Me.Entity_Name)
            xTemp.Append("' AND ")
            xTemp.Append(p_strWhere)
            xml.Append(Me.TxtToBase64Enc(xTemp.ToString))
            xml.Append("]]></nb_ref_rq>")

            xml.Append("<EntityName><![CDATA[")
            xml.Append(Me.Entity_Name.Trim)
            xml.Append("]]></EntityName>")
            xml.Append("<FullEntityName><![CDATA[")
            xml.Append(Me.FullEntity_Name.Trim)
            xml.Append("]]></FullEntityName>")

            xml.Append("</values>")

            ' GetPagination runs the count query on the same command. Its XML follows the closing
            ' </values> tag.
            xml.Append(GetPagination(p_strCurrentPage, p_strPageSize, xSQLCount.ToString, cmd, ""))

            ' LimiteRow wraps the row query for the requested page and page size, sorted with the
            ' highest IDICS first, and uses Dsn_FiType to pick the SQL form.
            cmd.CommandText = LimiteRow(xSQLRows.ToString, p_strPageSize, p_strCurrentPage, "ICS.IDICS DESC", Dsn_FiType)
            xSQLRows.Remove(0, xSQLRows.Length)

            oLstFields = cmd.Execute
            If Not oLstFields.EOF Then

                ' GetRows returns a two-dimensional array indexed (field, row), so GetValue(0, i)
                ' is the IDICS of row i and GetLength(1) is the number of rows. Positions 0 to 8
                ' follow the SELECT column order, so the SELECT and the reads below must change
                ' together.
                btRows = oLstFields.GetRows()
                oLstFields.Close()
                oLstFields = Nothing

                xml.Append("<lstics>")
                For i = 0 To btRows.GetLength(1) - 1
                    xml.Append("<row>")

                    xml.Append("<id>")
                    xml.Append(btRows.GetValue(0, i).ToString())
                    xml.Append("</id>")

                    xml.Append("<cntry><![CDATA[")
                    xml.Append(btRows.GetValue(1, i).ToString())
                    xml.Append("]]></cntry>")

                    xml.Append("<key><![CDATA[")
                    xml.Append(btRows.GetValue(2, i).ToString())
                    xml.Append("]]></key>")

                    xml.Append("<code><![CDATA[")
                    xml.Append(btRows.GetValue(3, i).ToString())
                    xml.Append("]]></code>")

                    xml.Append("<idcrean><![CDATA[")
                    xml.Append(btRows.GetValue(4, i).ToString())
                    xml.Append("]]></idcrean>")

                    xml.Append("<ncrean>")
                    xml.Append(btRows.GetValue(5, i).ToString())
                    xml.Append("</ncrean>")

                    xml.Append("<src>")
                    xml.Append(btRows.GetValue(6, i).ToString())
                    xml.Append("</src>")

                    xml.Append("<cnt>")
                    xml.Append(btRows.GetValue(7, i).ToString())
                    xml.Append("</cnt>")

                    xml.Append("<vpn><![CDATA[")
                    ' Only the owning VPNAME is trimmed before output; the other columns are
                    ' written as stored.
                    xml.Append(btRows.GetValue(8, i).ToString().Trim)
                    xml.Append("]]></vpn>")

                    xml.Append("</row>")
                Next i
                xml.Append("</lstics>")
            Else
                ' With no rows, the <lstics> element is left out entirely instead of being written
                ' empty.
                oLstFields = Nothing
            End If

            cmd = Nothing

            ' Rolling back ends the read-only transaction; nothing was written.
            cnxSPDB.RollbackTrans()
            cnxSPDB.Close()
            cnxSPDB = Nothing

            ImplList = xml.ToString
        Catch e As Exception
            ' lTrans is still 0 if the failure happened before BeginTrans.
            FreeDbContext(oLstFields, cmd, cnxSPDB, lTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60001]" & e.Message)
            End If
        Finally
            xSQLCount = Nothing
            xSQLRows = Nothing
            xTemp = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------
    'Modification d'un ICS
    '--------------------------------------------------------------------------------
    Public Function ImplModif(ByRef p_oValues As REQUESTDATA) As Boolean
        ' Updates the default flag, the modifying user and optionally the logo of one existing
        ' ICS, all in one transaction. The result starts as True and becomes False only after the
        ' commit, so False signals a completed update.
        Dim xSQL As New StringBuilder("", 1024)
        Dim xSQLWhere As New StringBuilder("", 512)
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim lTrans As Integer = 0

        ImplModif = True
        Try
            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)
            cmd.ActiveConnection = cnxSPDB

            lTrans = cnxSPDB.BeginTrans

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' ---------- Preparation de la clause WHERE selon la presence ou non de fille dans l'entité -------------
            If Me.Entity_Type = 2 Then
                ' The scope clause is built once and appended to every statement that targets the
                ' ICS by IDICS. An id outside the current entity, or outside its attached entities
                ' when Entity_Type is 2, therefore matches no row, and nothing is changed.
                xSQLWhere.Append(" AND ( ICS.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("')) ")
            Else
                xSQLWhere.Append(" AND ICS.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' ")
            End If

            ' ---------- CONSTRUCTION DE LA REQUETE SQL -----------------------------------------------------------
            xSQL.Append("UPDATE ICS SET ")
            ' Only USEDEFAULT and the modifying user are written here; country, key, code and
            ' identifiers stay as stored. A missing USEDEFAULT writes 0.
            If p_oValues.Item("USEDEFAULT") Is Nothing Then
                xSQL.Append("USEDEFAULT = 0,")
            Else
                xSQL.Append("USEDEFAULT = ")
                xSQL.Append(CInt(p_oValues.Item("USEDEFAULT").ToString).ToString)
                xSQL.Append(",")
            End If
            xSQL.Append("VUNAME_MOD='")
            xSQL.Append(Me.User_Name)
            xSQL.Append("',")
            xSQL.Append("FULLVUNAME_MOD=N'")
            xSQL.Append(Me.FullUser_Name.Replace("'", "''"))
            xSQL.Append("'")
            xSQL.Append(" WHERE IDICS =")
            ' CLng turns IDICS into a number before it goes into the SQL, so a non-numeric id
            ' throws and the method goes to its catch block.
            xSQL.Append(CLng(p_oValues.Item("IDICS").ToString).ToString)
            xSQL.Append(xSQLWhere.ToString)

            cmd.CommandText = xSQL.ToString
            xSQL.Remove(0, xSQL.Length)
            cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'SET USEDEFAULT = 0 OF OTHER ICS IF USEDEFAULT = 1 OF THIS ICS
            If Not p_oValues.Item("USEDEFAULT") Is Nothing AndAlso _
               String.Compare(p_oValues.Item("USEDEFAULT").ToString, "1") = 0 Then

                ' When this ICS becomes the default, every other ICS with the same CREAN is set
                ' back to 0, so at most one default remains for that creditor.
                xSQL.Append("UPDATE ICS SET USEDEFAULT = 0 WHERE CREAN = '")
                xSQL.Append(p_oValues.Item("CREAN").ToString.Replace("'", "''"))
                xSQL.Append("' AND IDICS <> ")
                xSQL.Append(CLng(p_oValues.Item("IDICS").ToString).ToString)

                cmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            'Modif ICSLOGO
            If Not p_oValues.Item("RPTLOGO") Is Nothing Then
                ' The logo update also requires VUNAME_MOD to be the current user. The first
                ' UPDATE has just written that value, so the row matches whenever it passed the
                ' scope clause.
                xSQL.Append("UPDATE ICS SET ICSLOGO = ? WHERE IDICS = ")
                xSQL.Append(CLng(p_oValues.Item("IDICS").ToString).ToString)
                xSQL.Append(" AND VUNAME_MOD = '")
                xSQL.Append(Me.User_Name)
                xSQL.Append("'")
                xSQL.Append(xSQLWhere.ToString)
                cmd.CommandText = xSQL.ToString
                cmd.Parameters.Append(cmd.CreateParameter("ICSLOGO", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, 2147483647, p_oValues.Item("RPTLOGO").ToString.Replace("*", "+")))
                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                xSQL.Remove(0, xSQL.Length)
                cmd.Parameters.Delete("ICSLOGO")
            End If
            ' The SUPLOGO "DEL" step runs after the RPTLOGO step, so when both are sent, the logo
            ' ends up NULL.
            If Not p_oValues.Item("SUPLOGO") Is Nothing AndAlso _
                String.Compare(p_oValues.Item("SUPLOGO").ToString, "DEL") = 0 Then
                xSQL.Append("UPDATE ICS SET ICSLOGO = NULL WHERE IDICS = ")
                xSQL.Append(CLng(p_oValues.Item("IDICS").ToString).ToString)
                xSQL.Append(" AND VUNAME_MOD = '")
                xSQL.Append(Me.User_Name)
                xSQL.Append("'")
                xSQL.Append(xSQLWhere.ToString)
                cmd.CommandText = xSQL.ToString
                cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            cnxSPDB.CommitTrans()
            cmd = Nothing
            cnxSPDB.Close()
            cnxSPDB = Nothing

            ImplModif = False
        Catch e As Exception
            Dim oLstFields As ADODB.Recordset = Nothing
            FreeDbContext(oLstFields, cmd, cnxSPDB, lTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60002]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60002]" & e.Message)
            End If
        Finally
            xSQL = Nothing
            xSQLWhere = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------
    'Affichage d'un ICS (ajout ou modification)
    '--------------------------------------------------------------------------------
    Public Function ImplView(ByVal p_strCmd As String, _
                             ByVal p_strIdIcs As String, _
                             ByRef p_oValues As REQUESTDATA) As String
        ' Builds the XML for the add or edit form of an ICS. In order, it adds the entity names,
        ' the paging echo, the creditor's country and NNE from SIGN_ENT, the key-check flag and
        ' the entity's default ICS. It then adds either the request values (ADD) or the stored row
        ' (MOD). No transaction is opened because the method only reads.
        Dim xml As New StringBuilder("", 4096)
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim oLstFields As ADODB.Recordset = Nothing

        ImplView = ""
        Try
            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)
            cmd.ActiveConnection = cnxSPDB

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' ---------- CONSTRUCTION DU NOM DE L'ENTTE ------------------------------------------------------------
            xml.Append("<EntityName><![CDATA[")
            xml.Append(Me.Entity_Name.Trim)
            xml.Append("]]></EntityName>")
            xml.Append("<FullEntityName><![CDATA[")
            xml.Append(Me.FullEntity_Name.Trim)
            xml.Append("]]></FullEntityName>")

            ' An empty CREAN is filled with the current entity and its full name. p_oValues is
            ' passed by reference, so both the caller and m_ViewAdd see the added values.
            If p_oValues.Item("CREAN") Is Nothing OrElse _
               String.IsNullOrEmpty(p_oValues.Item("CREAN").ToString) Then
                p_oValues.Item("CREAN") = Me.Entity_Name.Trim
                p_oValues.Item("CREAN_LABEL") = Me.FullEntity_Name.Trim
            End If

            ' PG_CUR and PG_NB are appended as they are, outside CDATA. Missing values fall back
            ' to page 1 and 20 rows, which matches ImplList's default page size.
            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                xml.Append("<pgcur>")
                xml.Append(p_oValues.Item("PG_CUR"))
                xml.Append("</pgcur>")
            Else
                xml.Append("<pgcur>1</pgcur>")
            End If

            If Not p_oValues.Item("PG_NB") Is Nothing Then
                xml.Append("<pgnb>")
                xml.Append(p_oValues.Item("PG_NB"))
                xml.Append("</pgnb>")
            Else
                xml.Append("<pgnb>20</pgnb>")
            End If
            ' The creditor's country and NNE come from SIGN_ENT by CREAN. Without a row, both tags
            ' are written empty.
            cmd.CommandText = "SELECT CODEPAYS,ID_ENTREPRISE_OTHE" & _
                              " FROM SIGN_ENT" & _
                              " WHERE VPNAME = '" & p_oValues.Item("CREAN").ToString.Replace("'", "''") & "'"
            oLstFields = cmd.Execute
            If Not oLstFields.EOF Then
                xml.Append("<CountryCrean>")
                xml.Append(oLstFields.Fields("CODEPAYS").Value.ToString.Trim)
                xml.Append("</CountryCrean>")

                xml.Append("<NNECrean>")
                xml.Append(oLstFields.Fields("ID_ENTREPRISE_OTHE").Value.ToString.Trim)
                xml.Append("</NNECrean>")
            Else
                xml.Append("<CountryCrean/><NNECrean/>")
            End If
            oLstFields.Close()
            oLstFields = Nothing

            ' Reads the same CTRLKEY row (IDKEY 6) that ImplImport uses to decide whether the ICS
            ' key is verified. ctrlics is 1 only when a row exists and its STATUS converts to
            ' True.
            cmd.CommandText = "SELECT STATUS" & _
                              " FROM CTRLKEY" & _
                              " WHERE VPNAME = '" & Me.Entity_Name & "'" & _
                              " AND IDKEY = 6"
            oLstFields = cmd.Execute
            If Not oLstFields.EOF Then
                If CBool(oLstFields.Fields("STATUS").Value) Then
                    xml.Append("<ctrlics>1</ctrlics>")
                Else
                    xml.Append("<ctrlics>0</ctrlics>")
                End If
            Else
                xml.Append("<ctrlics>0</ctrlics>")
            End If
            oLstFields.Close()
            oLstFields = Nothing

            ' ---------- Recupercation de l'ICS par defaut s'il existe ---------------------------------------------
            cmd.CommandText = "SELECT ICS.COUNTRY,ICS.KEYCTRL,ICS.CODE,ICS.IDCREAN" & _
                              " FROM ICS" & _
                              " WHERE VPNAME = '" & Me.Entity_Name & "'" & _
                              " AND USEDEFAULT = 1"
            ' Shows the first USEDEFAULT = 1 row found for the current entity only; attached
            ' entities are not searched. d_ics is left out when no such row exists.
            oLstFields = cmd.Execute
            If Not oLstFields.EOF Then
                xml.Append("<d_ics>")
                xml.Append("<cntry><![CDATA[")
                xml.Append(oLstFields.Fields("COUNTRY").Value)
                xml.Append("]]></cntry>")
                xml.Append("<key><![CDATA[")
                xml.Append(oLstFields.Fields("KEYCTRL").Value)
                xml.Append("]]></key>")
                xml.Append("<code><![CDATA[")
                xml.Append(oLstFields.Fields("CODE").Value)
                xml.Append("]]></code>")
                xml.Append("<idcrean><![CDATA[")
                xml.Append(oLstFields.Fields("IDCREAN").Value)
                xml.Append("]]></idcrean>")
                xml.Append("</d_ics>")
            End If
            oLstFields.Close()
            oLstFields = Nothing

            ' ---------- XML VIEW POUR AJOUT --------------------------------------------------------------------------
            If String.Compare(p_strCmd, "ADD") = 0 Then
                ' ADD echoes every request value, and MOD reloads the stored row by p_strIdIcs.
                ' Any other p_strCmd adds neither and writes no <cmd> tag. String.Compare is
                ' case-sensitive here, so "add" falls into that last case.
                m_ViewAdd(xml, p_oValues)
                xml.Append("<cmd>ADD</cmd>")
                ' ---------- XML VIEW POUR MODIF
            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                m_ViewModif(xml, p_strIdIcs, cmd)
                xml.Append("<cmd>MOD</cmd>")
            End If

            cmd = Nothing
            cnxSPDB.Close()
            cnxSPDB = Nothing

            ImplView = xml.ToString
        Catch e As Exception
            ' The transaction level is 0 because ImplView never begins a transaction.
            FreeDbContext(oLstFields, cmd, cnxSPDB, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60003]" & e.Message)
            End If
        End Try
    End Function

    '--------------------------------------------------------------------------------
    Private Sub m_ViewAdd(ByRef p_strXml As StringBuilder,
                          ByRef p_oValues As REQUESTDATA)
        ' Each key of p_oValues becomes an element of the same name that holds its trimmed value
        ' in CDATA, in the order Keys enumerates them. A key whose value is Nothing produces an
        ' empty element. Key names are used verbatim as tag names, so they must be valid XML
        ' names.
        Dim oEnum As System.Collections.IEnumerator
        Try
            oEnum = p_oValues.Keys.GetEnumerator
            While oEnum.MoveNext()
                p_strXml.Append("<")
                p_strXml.Append(oEnum.Current.ToString)
                p_strXml.Append("><![CDATA[")
                If Not p_oValues.Item(oEnum.Current.ToString) Is Nothing Then
                    p_strXml.Append(p_oValues.Item(oEnum.Current.ToString).ToString.Trim)
                End If
                p_strXml.Append("]]></")
                p_strXml.Append(oEnum.Current.ToString)
                p_strXml.Append(">")
            End While

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[61002]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[61002]" & e.Message)
            End If
        Finally
            oEnum = Nothing
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub m_ViewModif(ByRef p_strXml As StringBuilder,
                            ByVal p_strIdIcs As String,
                            ByRef p_oCmd As ADODB.Command)
        ' Runs on the caller's command and connection. It adds a <del> flag and the stored fields
        ' of one ICS to the XML that ImplView is building.
        Dim xSQL As New StringBuilder("", 1024)
        Dim oRs As ADODB.Recordset = Nothing
        Dim btValues As Array

        Try
            ' ---------- TESTE SI LE ICS PEUT ETRE SUPPRIMER -----------------------------------------------------
            xSQL.Append("SELECT COUNT(*) AS NUMELMNT FROM MDTMASTER WHERE IDICS = ")
            ' <del> is 0 when no MDTMASTER row refers to this IDICS and 1 otherwise. The count has
            ' no VPNAME filter, so it covers MDTMASTER rows of every entity.
            xSQL.Append(CLng(p_strIdIcs).ToString)
            p_oCmd.CommandText = xSQL.ToString
            xSQL.Remove(0, xSQL.Length)

            oRs = p_oCmd.Execute
            If CLng(oRs.Fields("NUMELMNT").Value) = 0 Then
                p_strXml.Append("<del>0</del>")
            Else
                p_strXml.Append("<del>1</del>")
            End If
            oRs.Close()
            oRs = Nothing

            ' ---------- PREPARE LA REQUETE ----------------------------------------------------------------------
            xSQL.Append("SELECT ICS.IDICS,ICS.COUNTRY,ICS.KEYCTRL,ICS.CODE,ICS.NNE,ICS.IDCREAN,ICS.CREAN,ENTITE.NOM,ICS.ICSLOGO,ICS.USEDEFAULT")
            xSQL.Append(" FROM ICS ")
            xSQL.Append(" LEFT OUTER JOIN ENTITE ON ICS.CREAN = ENTITE.VPNAME")
            xSQL.Append(" WHERE ")
            ' Uses the same entity scope as ImplList, so an IDICS owned by an unrelated entity
            ' returns no row and only <del> is written.
            If Me.Entity_Type = 2 Then
                xSQL.Append(" ( ICS.VPNAME = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("')) ")
            Else
                xSQL.Append(" ICS.VPNAME = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("' ")
            End If
            xSQL.Append(" AND ICS.IDICS = ")
            xSQL.Append(CLng(p_strIdIcs).ToString)

            p_oCmd.CommandText = xSQL.ToString
            xSQL.Remove(0, xSQL.Length)
            oRs = p_oCmd.Execute
            If Not oRs.EOF Then
                ' GetRows gives (field, row); only row 0 is read, and the field positions follow
                ' the SELECT list above.
                btValues = oRs.GetRows
                oRs.Close()
                oRs = Nothing

                ' The tag names KEY, ID, RPTLOGO and USEDEFAULT match the request keys that
                ' ImplCreate and ImplModif read, so the form can post the values back unchanged.
                p_strXml.Append("<idics>")
                p_strXml.Append(btValues.GetValue(0, 0).ToString)
                p_strXml.Append("</idics>")

                p_strXml.Append("<COUNTRY><![CDATA[")
                p_strXml.Append(btValues.GetValue(1, 0).ToString)
                p_strXml.Append("]]></COUNTRY>")

                p_strXml.Append("<KEY><![CDATA[")
                p_strXml.Append(btValues.GetValue(2, 0).ToString)
                p_strXml.Append("]]></KEY>")

                p_strXml.Append("<CODE><![CDATA[")
                p_strXml.Append(btValues.GetValue(3, 0).ToString)
                p_strXml.Append("]]></CODE>")

                p_strXml.Append("<NNE><![CDATA[")
                p_strXml.Append(btValues.GetValue(4, 0).ToString.Trim)
                p_strXml.Append("]]></NNE>")

                p_strXml.Append("<ID><![CDATA[")
                p_strXml.Append(btValues.GetValue(5, 0).ToString.Trim)
                p_strXml.Append("]]></ID>")

                p_strXml.Append("<CREAN><![CDATA[")
                p_strXml.Append(btValues.GetValue(6, 0).ToString.Trim)
                p_strXml.Append("]]></CREAN>")
                p_strXml.Append("<CREAN_LABEL><![CDATA[")
                p_strXml.Append(btValues.GetValue(7, 0).ToString.Trim)
                p_strXml.Append("]]></CREAN_LABEL>")

                ' A NULL logo converts to an empty string, so RPTLOGO is written only when a logo
                ' is stored.
                If Not String.IsNullOrEmpty(btValues.GetValue(8, 0).ToString) Then
                    p_strXml.Append("<RPTLOGO><![CDATA[")
                    p_strXml.Append(btValues.GetValue(8, 0).ToString)
                    p_strXml.Append("]]></RPTLOGO>")
                End If

                p_strXml.Append("<USEDEFAULT><![CDATA[")
                p_strXml.Append(btValues.GetValue(9, 0).ToString)
                p_strXml.Append("]]></USEDEFAULT>")

            Else
                oRs.Close()
                oRs = Nothing
            End If

        Catch e As Exception
            ' Only the recordset is handed to FreeDbContext; the command and connection belong to
            ' ImplView and are passed as Nothing.
            Dim oCmd As ADODB.Command = Nothing
            Dim oCnx As ADODB.Connection = Nothing
            FreeDbContext(oRs, oCmd, oCnx, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60004]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60004]" & e.Message)
            End If
        Finally
            xSQL = Nothing
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    Public Function ImplImport(ByVal p_strRptRejectFile As String,
                               ByVal p_strRptSuccessFile As String,
                               ByRef p_iNbOfCrea As Integer,
                               ByRef p_iNbOfMod As Integer,
                               ByRef p_iNbOfRej As Integer,
                               ByVal p_strXmlFile As String) As Boolean
        ' Imports every <ics> element of an XML file. Each element is parsed into two shared
        ' hashtables, checked by m_CtrlIcs, written by m_ImpIcsInDatabase, and logged to the
        ' success or reject report file. The creation, modification and rejection counters come
        ' back by reference. Rejected ICS are reported in the reject file and counters rather than
        ' as exceptions, and the function returns True once the loop has finished.
        Dim fp As System.IO.StreamWriter = Nothing
        Dim fpSuccess As System.IO.StreamWriter = Nothing
        Dim strXml As New StringBuilder("", 8192)
        Dim crntIcs As Object = Nothing
        Dim xmlDoc As System.Xml.XmlDocument = Nothing
        ' xmlHeader chooses the transaction mode. With 0, each ICS gets its own transaction,
        ' committed on success and rolled back on rejection. With 1, one transaction covers the
        ' whole file: the first rejection rolls everything back, zeroes the creation and
        ' modification counters and stops the loop.
        Dim xmlHeader As Integer
        Dim i As Integer
        Dim hCountValue As Integer
        Dim fastXmlFile As SERVEROBRLib.FastXmlFile = Nothing
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim oLstFields As ADODB.Recordset = Nothing
        Dim strHeader As String = Nothing
        Dim blnSuccess As Boolean
        ' Both hashtables live for the whole import. m_GetIcsValue adds their keys on the first
        ' ICS and only refreshes values afterwards, so the keys and column types stay aligned from
        ' one record to the next.
        Dim hashIcsVal As New Hashtable(50)
        Dim hashIcsType As New Hashtable(50)
        Dim bRollBack As Boolean = False
        Dim iTrans As Integer = 0
        Dim bCanUpdateCreaIcs As Boolean = False

        ImplImport = True
        Try
            '---------------------------------------------------------------------------------
            '---------- LOG FILE and SUCCESS FILE --------------------------------------------
            xmlHeader = 0
            ' Both reports are written as the import runs, with AutoFlush on. Each is an XML
            ' document opened here with <root> and closed after the loop.
            fp = System.IO.File.CreateText(p_strRptRejectFile)
            fpSuccess = System.IO.File.CreateText(p_strRptSuccessFile)
            fp.AutoFlush = True
            fpSuccess.AutoFlush = True
            fp.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            fpSuccess.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")

            xmlDoc = New System.Xml.XmlDocument()
            ' Setting XmlResolver to Nothing stops LoadXml from resolving external entities or
            ' DTDs referenced by the fragments.
            xmlDoc.XmlResolver = Nothing
            fastXmlFile = New SERVEROBRLib.FastXmlFileClass()
            fastXmlFile.SetDoc(p_strXmlFile)
            ' crntIcs holds the first fragment returned for "ics". The loop fetches the next one
            ' with NextXMLValue and stops when the text becomes empty.
            crntIcs = fastXmlFile.FirstXMLValue("ics")

            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)
            cmd.ActiveConnection = cnxSPDB

            'GET ENTITY_TYP
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If
            If Me.Entity_Type = -1 Then
                ' An Entity_Type of -1 is resolved with GetEntityType, because the scope rules in
                ' m_CtrlIcs depend on it.
                Me.Entity_Type = GetEntityType(cmd, Me.Entity_Name)
            End If

            If xmlHeader = 1 Then
                iTrans = cnxSPDB.BeginTrans
            End If

            '-- Recupere le statut du controle de la cle ICS --
            cmd.CommandText = "SELECT STATUS" & _
                              " FROM CTRLKEY" & _
                              " WHERE VPNAME = '" & Me.Entity_Name & "'" & _
                              " AND IDKEY = 6"
            ' bCanUpdateCreaIcs, taken from the CTRLKEY STATUS, only decides whether m_CtrlIcs
            ' verifies the ICS key with GetIcsKey. Without a row it stays False, and no key is
            ' verified.
            oLstFields = cmd.Execute
            If Not oLstFields.EOF Then
                bCanUpdateCreaIcs = CBool(oLstFields.Fields("STATUS").Value)
            End If
            oLstFields.Close()
            oLstFields = Nothing

            ' i numbers the ICS from 1 and appears in every report entry as the r attribute. The
            ' counters are reset before the loop because they are passed by reference.
            i = 1
            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0
            ' The file's XML header is put in front of every fragment so each fragment parses as a
            ' document of its own.
            strHeader = fastXmlFile.XMLHeader().ToString
            Do While Not String.IsNullOrEmpty(crntIcs.ToString)

                If xmlHeader <> 1 Then
                    iTrans = cnxSPDB.BeginTrans
                End If

                blnSuccess = False
                hCountValue = 0

                ' Each fragment is wrapped in <ics_list> so the //ics_list/ics/... paths used by
                ' m_GetIcsValue and m_IcsRptRej find its fields.
                strXml.Append(strHeader)

                strXml.Append("<ics_list>")
                strXml.Append(crntIcs.ToString)
                strXml.Append("</ics_list>")

                xmlDoc.LoadXml(strXml.ToString)

                Try

                    '---------- Control et enregistrement du ICS -----------------------------------------------
                    m_GetIcsValue(hashIcsVal, xmlDoc, hashIcsType)
                    ' hCountValue comes back from RecordIcs as 1 for a creation or 2 for a
                    ' modification and becomes the m attribute of the success entry.
                    RecordIcs(cmd, fp, blnSuccess, i, hashIcsVal, hashIcsType, hCountValue, p_iNbOfCrea, p_iNbOfRej, p_iNbOfMod, bCanUpdateCreaIcs)
                    ' On a rejection, m_CtrlIcs has already written and counted the reject entry,
                    ' so only the transaction needs undoing here.
                    If blnSuccess = True Then
                        If xmlHeader <> 1 Then
                            cnxSPDB.CommitTrans()
                        End If
                        m_GenXmlRptIcsSuccess(hashIcsVal, fpSuccess, i, hCountValue)
                    Else
                        If xmlHeader <> 1 Then
                            cnxSPDB.RollbackTrans()
                        End If
                        If xmlHeader = 1 Then
                            p_iNbOfCrea = 0
                            p_iNbOfMod = 0
                            cnxSPDB.RollbackTrans()
                            bRollBack = True
                            Exit Do
                        End If
                    End If

                Catch e As Exception
                    ' An exception inside one ICS is reported as IDS_ERREUR_DE_R using the raw XML
                    ' document, because the hashtable may be only partly filled. If writing that
                    ' report fails as well, the message goes to the event log instead.
                    Try
                        m_IcsRptRej(xmlDoc, fp, i, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                    Catch
                        WriteEventLog("ICS", e.Message, 2)
                    End Try
                    If xmlHeader <> 1 Then
                        cnxSPDB.RollbackTrans()
                    End If
                    If xmlHeader = 1 Then
                        p_iNbOfCrea = 0
                        p_iNbOfMod = 0
                        cnxSPDB.RollbackTrans()
                        bRollBack = True
                        Exit Do
                    End If
                End Try

                ' The builder, the document and the fragment are cleared before the next fragment
                ' is read, so no text carries over from one ICS to the next.
                strXml.Remove(0, strXml.Length)
                xmlDoc.RemoveAll()
                crntIcs = Nothing
                crntIcs = fastXmlFile.NextXMLValue()
                i += 1
            Loop

            '---------------------------------------------------------------------------------
            '---------- CLOSE LOG FILE AND SUCCESS FILE --------------------------------------
            fpSuccess.WriteLine("</root>")
            fp.WriteLine("</root>")
            fp.Close()
            fp.Dispose()
            fpSuccess.Close()
            fpSuccess.Dispose()

            '---------------------------------------------------------------------------------
            '---------- COMMIT ---------------------------------------------------------------
            If xmlHeader = 1 Then
                ' In whole-file mode, the single transaction is committed only when no ICS caused
                ' a rollback.
                If Not bRollBack Then cnxSPDB.CommitTrans()
            End If

            cmd = Nothing
            cnxSPDB.Close()
            cnxSPDB = Nothing

            ImplImport = True

        Catch e As Exception
            ' iTrans holds the level returned by the most recent BeginTrans.
            FreeDbContext(oLstFields, cmd, cnxSPDB, iTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60005]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60005]" & e.Message)
            End If
        Finally

            ' Dispose is called again in Finally so the report files are closed even when the loop
            ' fails. Disposing a StreamWriter that is already closed has no effect.
            If fp IsNot Nothing Then
                fp.Dispose()
                fp = Nothing
            End If
            If fpSuccess IsNot Nothing Then
                fpSuccess.Dispose()
                fpSuccess = Nothing
            End If

            hashIcsVal = Nothing
            hashIcsType = Nothing

            crntIcs = Nothing
            strXml = Nothing
            fastXmlFile = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------
    Private Sub m_GetIcsValue(ByRef p_oHashIcsValue As Hashtable,
                              ByRef p_objXmlDoc As System.Xml.XmlDocument,
                              ByRef p_oHashIcsType As Hashtable)
        ' Copies the fields of the current <ics> fragment into p_oHashIcsValue and records each
        ' key's SQL type in p_oHashIcsType. On the first call the table is empty, so every key is
        ' added with Add, including the audit columns, VPNAME and IMPSRC fixed at "1". Later calls
        ' reset the four values that are filled during writing and reread the eight XML fields,
        ' with SetTagValue's last argument True instead of False.
        Dim exp As Exception

        Try
            ' Hashtable.Add throws on a key that is already present, so the second and later ICS
            ' go through this refresh branch instead.
            If p_oHashIcsValue.Count > 0 Then

                ' ---------- Initialize the table -------------------------------------------------------------------
                p_oHashIcsValue("IDICS") = "" 'Initialiser lors de l'insertion en DB (for create and modification)
                p_oHashIcsValue("SOURCE") = "" 'Initialiser lors de l'insertion en DB (for create and modification)
                p_oHashIcsValue("DATE_TIME_CREA") = "" 'Initialiser lors de l'insertion en DB (only for create)
                p_oHashIcsValue("RANDOM") = "" 'Initialiser lors de l'insertion en DB (only for create)

                ' ---------- GET TAGS VALUE -------------------------------------------------------------------------
                SetTagValue(p_oHashIcsValue, "CREAN", "//ics_list/ics/creditor", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "COUNTRY", "//ics_list/ics/country", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "KEYCTRL", "//ics_list/ics/key", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "CODE", "//ics_list/ics/business_code", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "NNE", "//ics_list/ics/id_beforemigration", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "IDCREAN", "//ics_list/ics/id_ics", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "USEDEFAULT", "//ics_list/ics/default_entity_ics", p_objXmlDoc, True)
                SetTagValue(p_oHashIcsValue, "ICSLOGO", "//ics_list/ics/logo", p_objXmlDoc, True)
            Else
                ' ---------- Create the value table -----------------------------------------------------------------
                p_oHashIcsValue.Add("IDICS", "") 'Initialiser lors de l'insertion en DB (for create and modification)
                ' The type names INTEGER, STRING and DATE are passed to FormatValue in
                ' m_ImpIcsInDatabase to decide how each value is written in SQL.
                p_oHashIcsType.Add("IDICS", "INTEGER")
                p_oHashIcsValue.Add("IMPSRC", "1") ' INIT ORIGINE D'IMPORTATION
                p_oHashIcsType.Add("IMPSRC", "INTEGER")
                p_oHashIcsValue.Add("SOURCE", "") 'Initialiser lors de l'insertion en DB (for create and modification)
                p_oHashIcsType.Add("SOURCE", "INTEGER")
                p_oHashIcsValue.Add("RANDOM", "") 'Initialiser lors de l'insertion en DB (for create and modification)
                p_oHashIcsType.Add("RANDOM", "INTEGER")

                ' ---------- GET TAGS VALUE -------------------------------------------------------------------------
                SetTagValue(p_oHashIcsValue, "CREAN", "//ics_list/ics/creditor", p_objXmlDoc, False)
                p_oHashIcsType.Add("CREAN", "STRING")
                SetTagValue(p_oHashIcsValue, "COUNTRY", "//ics_list/ics/country", p_objXmlDoc, False)
                p_oHashIcsType.Add("COUNTRY", "STRING")
                SetTagValue(p_oHashIcsValue, "KEYCTRL", "//ics_list/ics/key", p_objXmlDoc, False)
                p_oHashIcsType.Add("KEYCTRL", "STRING")
                SetTagValue(p_oHashIcsValue, "CODE", "//ics_list/ics/business_code", p_objXmlDoc, False)
                p_oHashIcsType.Add("CODE", "STRING")
                SetTagValue(p_oHashIcsValue, "NNE", "//ics_list/ics/id_beforemigration", p_objXmlDoc, False)
                p_oHashIcsType.Add("NNE", "STRING")
                SetTagValue(p_oHashIcsValue, "IDCREAN", "//ics_list/ics/id_ics", p_objXmlDoc, False)
                p_oHashIcsType.Add("IDCREAN", "STRING")
                SetTagValue(p_oHashIcsValue, "USEDEFAULT", "//ics_list/ics/default_entity_ics", p_objXmlDoc, False)
                p_oHashIcsType.Add("USEDEFAULT", "INTEGER")
                SetTagValue(p_oHashIcsValue, "ICSLOGO", "//ics_list/ics/logo", p_objXmlDoc, False)
                p_oHashIcsType.Add("ICSLOGO", "STRING")

                ' DATE_TIME_CREA is added after the XML fields and gets a value only when
                ' m_ImpIcsInDatabase creates a row.
                p_oHashIcsValue.Add("DATE_TIME_CREA", "") 'Initialiser lors de l'insertion en DB (only for create)
                p_oHashIcsType.Add("DATE_TIME_CREA", "DATE")
                p_oHashIcsValue.Add("VUNAME_CREA", "")
                p_oHashIcsType.Add("VUNAME_CREA", "STRING")
                p_oHashIcsValue.Add("FULLVUNAME_CREA", "")
                p_oHashIcsType.Add("FULLVUNAME_CREA", "STRING")
                p_oHashIcsValue.Add("VUNAME_MOD", "")
                p_oHashIcsType.Add("VUNAME_MOD", "STRING")
                p_oHashIcsValue.Add("FULLVUNAME_MOD", "")
                p_oHashIcsType.Add("FULLVUNAME_MOD", "STRING")
                ' VPNAME is set once to the current entity and never refreshed, since it is the
                ' same for the whole import.
                p_oHashIcsValue.Add("VPNAME", Me.Entity_Name)
                p_oHashIcsType.Add("VPNAME", "STRING")

            End If

        Catch exp
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60006]" & exp.Message & "<!--" & exp.StackTrace & "-->")
            Else
                RaiseComException("[60006]" & exp.Message)
            End If
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    Public Sub RecordIcs(ByRef p_oCmd As ADODB.Command,
                         ByRef p_hwdRptRejectFile As System.IO.StreamWriter,
                         ByRef p_blnSuccess As Boolean,
                         ByVal p_intI As Integer,
                         ByRef p_oHashIcsValue As Hashtable,
                         ByRef p_oHashIcsType As Hashtable,
                         ByRef p_iMode As Integer,
                         ByRef p_iNbOfCrea As Integer,
                         ByRef p_iNbOfRej As Integer,
                         ByRef p_iNbOfMod As Integer,
                         ByVal p_blnCheckIcsKey As Boolean)
        ' Runs the checks first and writes to the database only when they pass. p_blnSuccess
        ' carries the combined outcome back to ImplImport, and p_iMode carries the creation or
        ' modification choice made by m_CtrlIcs.
        Dim exp As Exception

        Try
            '---------- CONTROL THE ICS ------------------------------------------------------------------
            p_blnSuccess = m_CtrlIcs(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_iNbOfRej, p_blnCheckIcsKey)

            '---------- WRITE THE ICS on DB ----------------------------------------------------------------
            If p_blnSuccess Then
                ' Writing happens only after every check has passed, so the creation and
                ' modification counters never include a rejected ICS.
                p_blnSuccess = m_ImpIcsInDatabase(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_oHashIcsType, p_iNbOfCrea, p_iNbOfMod)
            End If

        Catch exp
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60007]" & exp.Message & "<!--" & exp.StackTrace & "-->")
            Else
                RaiseComException("[60007]" & exp.Message)
            End If
        End Try

    End Sub

    '--------------------------------------------------------------------------------
    Private Function m_CtrlIcs(ByRef p_oHashIcsValue As Hashtable,
                               ByRef p_hwdRptRejectFile As System.IO.StreamWriter,
                               ByVal p_intI As Integer,
                               ByRef p_oCmd As ADODB.Command,
                               ByRef p_iMode As Integer,
                               ByRef p_iNbOfRej As Integer,
                               ByVal p_blnCheckIcsKey As Boolean) As Boolean
        ' Validates and completes one imported ICS in its hashtable, applying the rules in a fixed
        ' order. The first rule that fails writes one reject entry, counts it and makes the
        ' function return False. Along the way it fills defaults (COUNTRY from the creditor, CODE
        ' "ZZZ", USEDEFAULT, SOURCE) and may reset other default flags in the database. Finally it
        ' chooses between creation (mode 1) and modification (mode 2, with IDICS set).
        Dim strCrean As String
        Dim strCountryCrean As String
        Dim xSQL As New StringBuilder("", 256)
        Dim oRs As ADODB.Recordset = Nothing

        m_CtrlIcs = False
        Try
            ' ---------- CONTROLE du crean ----------------------------------------------------------------------
            strCrean = p_oHashIcsValue("CREAN").ToString
            ' strCrean is reused below for each field in turn, not only for the creditor.
            If String.IsNullOrEmpty(strCrean) Then
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR1", "", p_iNbOfRej)
                Exit Function
            End If

            ' The creditor must be an ENTITE whose TYPE_PARTENAIRE is not 1. It must also be the
            ' current entity itself or, when Entity_Type is 2, an entity attached to it. A count
            ' of 0 rejects the ICS with IDS_IMP_ICS_ERR12.
            xSQL.Append(" select count(*) AS NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 ")
            xSQL.Append(" AND ENTITE.VPNAME = '")
            xSQL.Append(strCrean.Replace("'", "''"))
            xSQL.Append("'")

            If Me.Entity_Type = 2 Then
                xSQL.Append(" AND ( ENTITE.VPNAME = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("' OR ENTITE.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("')) ")
            Else
                xSQL.Append(" AND ENTITE.VPNAME = '" & Me.Entity_Name & "' ")
            End If

            ' Each query runs in its own Try, so a database error becomes a reject entry for this
            ' ICS, carrying the message, instead of stopping the import.
            Try
                p_oCmd.CommandText = xSQL.ToString
                oRs = p_oCmd.Execute
                xSQL.Remove(0, xSQL.Length)
            Catch e As Exception
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                ' Only the recordset is handed over; the command and connection belong to
                ' ImplImport and stay in use for the next ICS.
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Exit Function
            End Try

            ' Exiting here leaves oRs open, and the Finally block then passes it to FreeDbContext.
            If CInt(oRs.Fields("NUMELMNT").Value) = 0 Then
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR12", "", p_iNbOfRej)
                Exit Function
            End If
            oRs.Close()
            oRs = Nothing

            ' ---------- GET the attached pays -------------------------------------------------------------------
            xSQL.Append(" select SIGN_ENT.CODEPAYS from ENTITE,SIGN_ENT where ENTITE.TYPE_PARTENAIRE<>1 AND ENTITE.VPNAME = SIGN_ENT.VPNAME ")
            ' The creditor's country comes from its SIGN_ENT row. With no row, the ICS is rejected
            ' with IDS_IMP_ICS_ERR2 even when the file gives a COUNTRY.
            xSQL.Append(" AND ENTITE.VPNAME = '")
            xSQL.Append(strCrean.Replace("'", "''"))
            xSQL.Append("'")

            Try
                p_oCmd.CommandText = xSQL.ToString
                oRs = p_oCmd.Execute
                xSQL.Remove(0, xSQL.Length)
            Catch e As Exception
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Exit Function
            End Try

            If oRs.EOF Then
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR2", "", p_iNbOfRej)
                Exit Function
            End If
            ' strCountryCrean is used only when the file leaves COUNTRY empty.
            strCountryCrean = oRs.Fields("CODEPAYS").Value.ToString
            oRs.Close()
            oRs = Nothing

            '---------- CONTROL the COUNTRY ------------------------------------------------------------------
            strCrean = p_oHashIcsValue("COUNTRY").ToString
            ' An empty COUNTRY takes the creditor's CODEPAYS. A given country must resolve to a
            ' name through GetCountryNameFromCountryCode; otherwise the ICS is rejected with
            ' IDS_IMP_ICS_ERR3.
            If String.IsNullOrEmpty(strCrean) Then
                p_oHashIcsValue("COUNTRY") = strCountryCrean
            Else
                If String.IsNullOrEmpty(GetCountryNameFromCountryCode(strCrean)) Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR3", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            ' ---------- CONTROL the KEYCTRL --------------------------------------------------------------------
            strCrean = p_oHashIcsValue("KEYCTRL").ToString
            ' KEYCTRL is required and may have at most 2 characters: "" gives IDS_IMP_ICS_ERR4 and
            ' "123" gives IDS_IMP_ICS_ERR5.
            If String.IsNullOrEmpty(strCrean) Then
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR4", "", p_iNbOfRej)
                Exit Function
            Else
                If strCrean.Length > 2 Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR5", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            '---------- CONTROL the CODE ------------------------------------------------------------------
            strCrean = p_oHashIcsValue("CODE").ToString
            ' An empty CODE becomes "ZZZ", and a CODE of more than 3 characters gives
            ' IDS_IMP_ICS_ERR6.
            If String.IsNullOrEmpty(strCrean) Then
                p_oHashIcsValue("CODE") = "ZZZ"
            Else
                If strCrean.Length > 3 Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR6", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            ' ---------- CONTROL THE NNE ------------------------------------------------------------------------
            strCrean = p_oHashIcsValue("NNE").ToString
            ' When an NNE is given, the limit is 6 characters if COUNTRY is "FR" and 35 otherwise,
            ' so FR with a 7-character NNE gives IDS_IMP_ICS_ERR7. Without an NNE, the countries
            ' "BE", "FR" and "LU" are rejected with IDS_ICS_MIGR_ERR1. COUNTRY may already hold
            ' the creditor's default from the step above.
            If Not String.IsNullOrEmpty(strCrean) Then
                If String.Compare(p_oHashIcsValue("COUNTRY").ToString, "FR") = 0 Then
                    If strCrean.Length > 6 Then
                        m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR7", "", p_iNbOfRej)
                        Exit Function
                    End If
                Else
                    If strCrean.Length > 35 Then
                        m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR8", "", p_iNbOfRej)
                        Exit Function
                    End If
                End If
            Else
                If String.Compare(p_oHashIcsValue("COUNTRY").ToString, "BE") = 0 OrElse
                   String.Compare(p_oHashIcsValue("COUNTRY").ToString, "FR") = 0 OrElse
                   String.Compare(p_oHashIcsValue("COUNTRY").ToString, "LU") = 0 Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ICS_MIGR_ERR1", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            '---------- CONTROL the ORIGINAL IDENTITY ------------------------------------------------------------------
            strCrean = p_oHashIcsValue("IDCREAN").ToString
            ' IDCREAN is required and limited to 28 characters; the two cases give
            ' IDS_IMP_ICS_ERR9 and IDS_IMP_ICS_ERR10.
            If String.IsNullOrEmpty(strCrean) Then
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR9", "", p_iNbOfRej)
                Exit Function
            Else
                If strCrean.Length > 28 Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR10", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            '---------- PEUT EFFECTUER LE CONTROL UNIQUEMENT DE SI LE FLAG EST TRUE ------------------------------------
            If p_blnCheckIcsKey Then
                ' When the CTRLKEY flag is on, GetIcsKey receives country, key, code and
                ' identifier joined together. For COUNTRY "FR", KEYCTRL "12", CODE "ZZZ" and
                ' IDCREAN "X", that is "FR12ZZZX". The given KEYCTRL must equal the result
                ' exactly.
                If String.Compare(p_oHashIcsValue("KEYCTRL").ToString, GetIcsKey(p_oHashIcsValue("COUNTRY").ToString & p_oHashIcsValue("KEYCTRL").ToString & p_oHashIcsValue("CODE").ToString & p_oHashIcsValue("IDCREAN").ToString)) <> 0 Then
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_ICS_ERR11", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            '---------- CONTROL THE DEFAULT ICS ---------------------------------------------------------------
            strCrean = p_oHashIcsValue("USEDEFAULT").ToString
            ' An empty USEDEFAULT makes this ICS the default only if the creditor has no ICS yet
            ' under the current entity. An explicit value counts as default only when it reads
            ' TRUE in any letter case, so "1" or "yes" give 0.
            If String.IsNullOrEmpty(strCrean) Then
                xSQL.Append(" select count(*) AS NUMELMNT from ICS where CREAN = N'")
                xSQL.Append(p_oHashIcsValue("CREAN").ToString.Replace("'", "''"))
                xSQL.Append("' AND VPNAME = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("'")

                Try
                    p_oCmd.CommandText = xSQL.ToString
                    oRs = p_oCmd.Execute
                    xSQL.Remove(0, xSQL.Length)
                Catch e As Exception
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                    FreeDbContext(oRs, Nothing, Nothing, 0)
                    Exit Function
                End Try
                If CInt(oRs.Fields("NUMELMNT").Value) > 0 Then
                    p_oHashIcsValue("USEDEFAULT") = "0"
                Else
                    p_oHashIcsValue("USEDEFAULT") = "1"
                End If

                oRs.Close()
                oRs = Nothing
            Else
                If String.Compare(p_oHashIcsValue("USEDEFAULT").ToString.ToUpper, "TRUE") = 0 Then
                    p_oHashIcsValue("USEDEFAULT") = "1"
                Else
                    p_oHashIcsValue("USEDEFAULT") = "0"
                End If
            End If

            ' For a default ICS, every ICS of this creditor under the current entity loses its
            ' flag now, before the row is written. This runs inside ImplImport's transaction, so a
            ' rollback of this ICS undoes it too.
            If String.Compare(p_oHashIcsValue("USEDEFAULT").ToString, "1") = 0 Then
                xSQL.Append(" UPDATE ICS SET USEDEFAULT = 0 WHERE CREAN = N'")
                xSQL.Append(p_oHashIcsValue("CREAN").ToString.Replace("'", "''"))
                xSQL.Append("' AND VPNAME = '")
                xSQL.Append(Me.Entity_Name)
                xSQL.Append("'")

                Try
                    p_oCmd.CommandText = xSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    xSQL.Remove(0, xSQL.Length)
                Catch e As Exception
                    m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                    FreeDbContext(oRs, Nothing, Nothing, 0)
                    Exit Function
                End Try
            End If

            '---------- CONTROL THE SOURCE -------------------------------------------------------------------------------
            'Source = 0 si l'ICS est cree et ensuite migre
            'Source = 1 si l'ICS est migre et ensuite cree
            If String.IsNullOrEmpty(p_oHashIcsValue("NNE").ToString) OrElse
               String.Compare(p_oHashIcsValue("NNE").ToString, p_oHashIcsValue("IDCREAN").ToString) = 0 Then
                ' Same SOURCE rule as ImplCreate: 0 when NNE is empty or equals IDCREAN, and 1
                ' otherwise.
                p_oHashIcsValue("SOURCE") = "0"
            Else
                p_oHashIcsValue("SOURCE") = "1"
            End If

            '-----------CONTROL THE IDICS AND SET MODE CREATION OR MODIFICATION -----------------------------------------
            xSQL.Append("Select IDICS from ICS where IDCREAN = N'")
            ' An existing row with the same trimmed IDCREAN, COUNTRY, KEYCTRL and CODE under the
            ' current entity turns the import into a modification of that IDICS.
            xSQL.Append(p_oHashIcsValue("IDCREAN").ToString.Replace("'", "''").Trim)
            xSQL.Append("' AND COUNTRY = N'")
            xSQL.Append(p_oHashIcsValue("COUNTRY").ToString.Replace("'", "''").Trim)
            xSQL.Append("' AND KEYCTRL = N'")
            xSQL.Append(p_oHashIcsValue("KEYCTRL").ToString.Replace("'", "''").Trim)
            xSQL.Append("' AND CODE = N'")
            xSQL.Append(p_oHashIcsValue("CODE").ToString.Replace("'", "''").Trim)
            xSQL.Append("' and VPNAME = '")
            xSQL.Append(Me.Entity_Name)
            xSQL.Append("'")

            Try
                p_oCmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                oRs = p_oCmd.Execute
            Catch e As Exception
                m_IcsRptRej(p_oHashIcsValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                FreeDbContext(oRs, Nothing, Nothing, 0)
                Exit Function
            End Try

            ' Only the matching audit pair is filled: VUNAME_MOD and FULLVUNAME_MOD for mode 2, or
            ' VUNAME_CREA and FULLVUNAME_CREA for mode 1.
            If Not oRs.EOF Then
                ' ---------- MODIFICATION ---------------------------------------------------------------------------
                p_iMode = 2
                p_oHashIcsValue("IDICS") = oRs.Fields("IDICS").Value.ToString
                p_oHashIcsValue("VUNAME_MOD") = Me.User_Name
                p_oHashIcsValue("FULLVUNAME_MOD") = Me.FullUser_Name
            Else
                ' ---------- CREATION -------------------------------------------------------------------------------
                p_iMode = 1
                p_oHashIcsValue("VUNAME_CREA") = Me.User_Name
                p_oHashIcsValue("FULLVUNAME_CREA") = Me.FullUser_Name
            End If

            m_CtrlIcs = True

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60008]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60008]" & e.Message)
            End If
            Exit Function
        Finally
            ' Finally runs on every exit, including the early rejections, so any recordset still
            ' held in oRs is passed to FreeDbContext.
            FreeDbContext(oRs, Nothing, Nothing, 0)
            xSQL = Nothing
            strCrean = Nothing
        End Try

    End Function

    '--------------------------------------------------------------------------------
    Private Sub m_IcsRptRej(ByRef p_oHashIcsValue As Hashtable,
                            ByRef p_hwdRptRejectFile As System.IO.StreamWriter,
                            ByVal p_intI As Integer,
                            ByVal p_strMotif As String,
                            ByVal p_strErrDesc As String,
                            ByRef p_iNbOfRej As Integer)

        ' Writes one reject entry from the hashtable values. The entry holds the reason key as m,
        ' the record number as r, the error text, and a row class that is clsRqLstLight for even
        ' numbers and clsRqLst for odd ones. It also holds the creditor and the ICS as COUNTRY,
        ' KEYCTRL, CODE and IDCREAN joined together. p_iNbOfRej is increased only after the entry
        ' is complete.
        Try
            p_hwdRptRejectFile.WriteLine("<ics><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)

            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            p_hwdRptRejectFile.WriteLine("<m_crean><![CDATA[{0}]]></m_crean>", p_oHashIcsValue("CREAN").ToString)
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_oHashIcsValue("COUNTRY").ToString & p_oHashIcsValue("KEYCTRL").ToString & p_oHashIcsValue("CODE").ToString & p_oHashIcsValue("IDCREAN").ToString)

            p_hwdRptRejectFile.WriteLine("</item></ics>")

            p_iNbOfRej += 1
        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60009]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60009]" & e.Message)
            End If
        End Try

    End Sub

    '--------------------------------------------------------------------------------
    Private Sub m_IcsRptRej(ByRef p_objXmlDoc As System.Xml.XmlDocument,
                            ByRef p_hwdRptRejectFile As System.IO.StreamWriter,
                            ByVal p_intI As Integer,
                            ByVal p_strMotif As String,
                            ByVal p_strErrDesc As String,
                            ByRef p_iNbOfRej As Integer)

        ' Uses the same entry layout as the hashtable overload, but reads the fields from the
        ' parsed fragment with XPath, so it can report an ICS whose hashtable was never filled. If
        ' the fragment lacks one of the four tags, SelectSingleNode returns Nothing and writing
        ' the entry fails with [60010].
        Try
            p_hwdRptRejectFile.WriteLine("<ics><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)

            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If


            p_hwdRptRejectFile.WriteLine("<m_crean><![CDATA[{0}]]></m_crean>", p_objXmlDoc.SelectSingleNode("//ics_list/ics/creditor").InnerText)
            p_hwdRptRejectFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_objXmlDoc.SelectSingleNode("//ics_list/ics/country").InnerText & p_objXmlDoc.SelectSingleNode("//ics_list/ics/key").InnerText & p_objXmlDoc.SelectSingleNode("//ics_list/ics/business_code").InnerText & p_objXmlDoc.SelectSingleNode("//ics_list/ics/id_ics").InnerText)

            p_hwdRptRejectFile.WriteLine("</item></ics>")

            p_iNbOfRej += 1
        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60010]" & e.Message)
            End If
        End Try

    End Sub

    '--------------------------------------------------------------------------------
    Private Sub m_GenXmlRptIcsSuccess(ByRef p_hashIcsVal As Hashtable,
                                      ByRef p_hwdRptFile As System.IO.StreamWriter,
                                      ByVal p_intI As Integer,
                                      Optional ByVal p_iMode As Integer = 0)

        ' Writes one success entry with the mode (1 for creation, 2 for modification) as m and the
        ' record number as r. Here m sits on <ics>, whereas the reject entry puts it on <item>.
        ' Nothing is written when no writer is given.
        Try
            If p_hwdRptFile Is Nothing Then
                Exit Sub
            Else
                p_hwdRptFile.WriteLine("<ics m=""{0}""><item r=""{1}"">", p_iMode.ToString, p_intI.ToString)

                If p_intI Mod 2 = 0 Then
                    p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
                Else
                    p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
                End If
                p_hwdRptFile.WriteLine("<m_crean><![CDATA[{0}]]></m_crean>", p_hashIcsVal("CREAN").ToString)
                p_hwdRptFile.WriteLine("<m_ics><![CDATA[{0}]]></m_ics>", p_hashIcsVal("COUNTRY").ToString & p_hashIcsVal("KEYCTRL").ToString & p_hashIcsVal("CODE").ToString & p_hashIcsVal("IDCREAN").ToString)

                p_hwdRptFile.WriteLine("</item></ics>")
            End If
        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60011]" & e.Message)
            End If
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    Private Function m_ImpIcsInDatabase(ByRef p_oHashIcsValue As Hashtable,
                                        ByRef p_hwdRptRejectFile As System.IO.StreamWriter,
                                        ByVal p_intI As Integer,
                                        ByRef p_oCmd As ADODB.Command,
                                        ByVal p_iMode As Integer,
                                        ByRef p_oHasIcsType As Hashtable,
                                        ByRef p_iNbOfCrea As Integer,
                                        ByRef p_iNbOfMod As Integer) As Boolean

        ' Writes one checked ICS from the hashtable as an UPDATE (mode 2) or an INSERT (any other
        ' mode). The column lists are built by enumerating the hashtable, and each value is
        ' formatted with FormatValue using its type from p_oHasIcsType. The logo is stored
        ' afterwards through a binary parameter. On success the function increases the matching
        ' counter and returns True.
        Dim strField As New StringBuilder("", 2048)
        Dim strVal As New StringBuilder("", 2048)
        Dim strVal1 As String = ""
        Dim oHList As IDictionaryEnumerator = Nothing
        Dim xSQL As New StringBuilder("", 4096)
        Dim oRs As ADODB.Recordset = Nothing
        Dim lngIdIcs As Long
        Dim strCrDate As String
        Dim strRandom As String
        Dim crDate As Date = New Date
        Dim rndForRandom As System.Random = New Random

        m_ImpIcsInDatabase = False
        Try

            '---------- MODIFICATION ---------------------------------------------------------
            If p_iMode = 2 Then
                ' With m_iCanUpdateCreaIcs set to 1, the update writes only the modifying user and
                ' USEDEFAULT. The user goes in first, so strField is never empty when USEDEFAULT
                ' is appended.
                If m_iCanUpdateCreaIcs = 1 Then
                    strField.Append("FULLVUNAME_MOD=N'")
                    strField.Append(Me.FullUser_Name.Replace("'", "''"))
                    strField.Append("'")
                    strField.Append(",VUNAME_MOD='")
                    strField.Append(Me.User_Name)
                    strField.Append("'")
                End If
                ' Hashtable enumeration order is not fixed, so the column order in the SET list
                ' can vary, which does not matter for an UPDATE.
                oHList = p_oHashIcsValue.GetEnumerator
                While oHList.MoveNext
                    If m_iCanUpdateCreaIcs = 1 Then
                        If String.Compare(oHList.Key.ToString, "USEDEFAULT") = 0 Then
                            strVal1 = oHList.Value.ToString
                            If Not String.IsNullOrEmpty(strVal1) Then
                                FormatValue(strVal1, p_oHasIcsType(oHList.Key.ToString).ToString)

                                If strField.Length = 0 Then
                                    strField.Append(oHList.Key.ToString)
                                    strField.Append("=")
                                    strField.Append(strVal1)
                                Else
                                    strField.Append(",")
                                    strField.Append(oHList.Key.ToString)
                                    strField.Append("=")
                                    strField.Append(strVal1)
                                End If
                            End If
                        End If
                    Else
                        ' Otherwise, every key is written except IDICS, RANDOM, the logo, the
                        ' identity fields and the creation audit columns. That leaves IMPSRC,
                        ' SOURCE, USEDEFAULT, VUNAME_MOD, FULLVUNAME_MOD and VPNAME. Empty values
                        ' are skipped, so those columns keep their stored content.
                        If String.Compare(oHList.Key.ToString, "IDICS") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "VUNAME_CREA") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "DATE_TIME_CREA") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "RANDOM") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "ICSLOGO") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "CREAN") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "COUNTRY") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "KEYCTRL") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "CODE") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "NNE") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "IDCREAN") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "FULLVUNAME_CREA") = 0 Then
                        Else
                            strVal1 = oHList.Value.ToString
                            If Not String.IsNullOrEmpty(strVal1) Then
                                FormatValue(strVal1, p_oHasIcsType(oHList.Key.ToString).ToString)

                                If strField.Length = 0 Then
                                    strField.Append(oHList.Key.ToString)
                                    strField.Append("=")
                                    strField.Append(strVal1)
                                Else
                                    strField.Append(",")
                                    strField.Append(oHList.Key.ToString)
                                    strField.Append("=")
                                    strField.Append(strVal1)
                                End If
                            End If
                        End If
                    End If
                End While

                ' The row is addressed by the IDICS found in m_CtrlIcs and by the VPNAME held in
                ' the hashtable.
                xSQL.Append(" UPDATE ICS SET ")
                xSQL.Append(strField.ToString)
                xSQL.Append(" WHERE IDICS = ")
                xSQL.Append(p_oHashIcsValue("IDICS").ToString)
                xSQL.Append(" AND VPNAME = '")
                xSQL.Append(p_oHashIcsValue("VPNAME").ToString)
                xSQL.Append("'")
                p_oCmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


                ' Update Icslogo
                If Not String.IsNullOrEmpty(p_oHashIcsValue("ICSLOGO").ToString) Then

                    ' The logo update matches only when VUNAME_MOD is the current user. The UPDATE
                    ' above has just written that value in both modes.
                    xSQL.Append("UPDATE ICS SET ICSLOGO = ? WHERE IDICS = ")
                    xSQL.Append(p_oHashIcsValue("IDICS").ToString)
                    xSQL.Append(" AND VUNAME_MOD = '")
                    xSQL.Append(Me.User_Name)
                    xSQL.Append("'")
                    xSQL.Append(" AND VPNAME = '")
                    xSQL.Append(Me.Entity_Name)
                    xSQL.Append("'")

                    p_oCmd.CommandText = xSQL.ToString
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ICSLOGO", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, 2147483647, p_oHashIcsValue("ICSLOGO").ToString.Replace("*", "+")))
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    xSQL.Remove(0, xSQL.Length)
                    p_oCmd.Parameters.Delete("ICSLOGO")
                End If

                p_iNbOfMod += 1
            Else
                '---------- CREATION ------------------------------------------------------------------------------------
                ' ---------- GENERATION DES DONNES VARIABLE ------------------------------------------------------------
                crDate = System.DateTime.Now
                ' Builds the same timestamp and random pair as ImplCreate. The timestamp is stored
                ' in the hashtable so the INSERT can write it as its first value.
                strCrDate = crDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                strRandom = rndForRandom.Next(rndForRandom.GetHashCode And Integer.MaxValue).ToString
                p_oHashIcsValue("DATE_TIME_CREA") = strCrDate

                ' ---------- CREATION DU ICS ---------------------------------------------------------------------------
                If m_iCanUpdateCreaIcs = 1 Then
                    ' In the restricted mode, RANDOM is put first in both lists directly, because
                    ' it is not among the keys the loop below accepts. In the other mode it goes
                    ' through the hashtable like the other values.
                    strField.Append("RANDOM")
                    strVal.Append(strRandom)
                Else
                    p_oHashIcsValue("RANDOM") = strRandom
                End If
                oHList = p_oHashIcsValue.GetEnumerator
                While oHList.MoveNext
                    If m_iCanUpdateCreaIcs = 1 Then
                        ' The restricted mode inserts only the creditor, the ICS parts, NNE, the
                        ' creation user, VPNAME, USEDEFAULT and SOURCE, so IMPSRC is not written.
                        ' Unlike the update branch, empty values are still written, in whatever
                        ' form FormatValue gives them.
                        If String.Compare(oHList.Key.ToString, "CREAN") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "COUNTRY") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "KEYCTRL") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "CODE") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "NNE") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "IDCREAN") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "VUNAME_CREA") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "FULLVUNAME_CREA") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "VPNAME") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "USEDEFAULT") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "SOURCE") = 0 Then

                            strVal1 = oHList.Value.ToString
                            If strField.Length = 0 Then
                                strField.Append(oHList.Key.ToString)
                            Else
                                strField.Append(",")
                                strField.Append(oHList.Key.ToString)
                            End If
                            FormatValue(strVal1, p_oHasIcsType(oHList.Key.ToString).ToString)
                            If strVal.Length = 0 Then
                                strVal.Append(strVal1)
                            Else
                                strVal.Append(",")
                                strVal.Append(strVal1)
                            End If
                        End If
                    Else
                        ' Otherwise, all keys are inserted except IDICS, the modification audit
                        ' pair, the logo and DATE_TIME_CREA. DATE_TIME_CREA is skipped here
                        ' because the INSERT adds it as its first column.
                        If String.Compare(oHList.Key.ToString, "IDICS") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "VUNAME_MOD") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "ICSLOGO") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "DATE_TIME_CREA") = 0 OrElse
                           String.Compare(oHList.Key.ToString, "FULLVUNAME_MOD") = 0 Then

                        Else
                            strVal1 = oHList.Value.ToString
                            If strField.Length = 0 Then
                                strField.Append(oHList.Key.ToString)
                            Else
                                strField.Append(",")
                                strField.Append(oHList.Key.ToString)
                            End If
                            FormatValue(strVal1, p_oHasIcsType(oHList.Key.ToString).ToString)
                            If strVal.Length = 0 Then
                                strVal.Append(strVal1)
                            Else
                                strVal.Append(",")
                                strVal.Append(strVal1)
                            End If
                        End If
                    End If
                End While

                ' Columns and values are appended in the same enumeration order, so each value
                ' stays at the position of its column.
                xSQL.Append(" INSERT INTO ICS (DATE_TIME_CREA,")
                xSQL.Append(strField.ToString)
                xSQL.Append(") VALUES (")
                xSQL.Append(p_oHashIcsValue("DATE_TIME_CREA").ToString)
                xSQL.Append(",")
                xSQL.Append(strVal)
                xSQL.Append(")")

                p_oCmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Update icslogo
                If Not String.IsNullOrEmpty(p_oHashIcsValue("ICSLOGO").ToString) Then

                    ' As in ImplCreate, the new IDICS is found again by the DATE_TIME_CREA and
                    ' RANDOM pair. The logo update also requires VUNAME_CREA to be the current
                    ' user, which the INSERT has written in both modes.
                    xSQL.Append("SELECT IDICS FROM ICS WHERE DATE_TIME_CREA = ")
                    xSQL.Append(strCrDate)
                    xSQL.Append(" AND RANDOM = ")
                    xSQL.Append(strRandom)
                    p_oCmd.CommandText = xSQL.ToString
                    ' If the lookup finds no row, reading Fields(0) fails and the error leaves
                    ' through the catch block.
                    lngIdIcs = p_oCmd.Execute().Fields(0).Value
                    xSQL.Remove(0, xSQL.Length)

                    xSQL.Append("UPDATE ICS SET ICSLOGO = ? WHERE IDICS = ")
                    xSQL.Append(lngIdIcs)
                    xSQL.Append(" AND VUNAME_CREA = '")
                    xSQL.Append(Me.User_Name)
                    xSQL.Append("'")
                    xSQL.Append(" AND VPNAME = '")
                    xSQL.Append(Me.Entity_Name)
                    xSQL.Append("'")

                    p_oCmd.CommandText = xSQL.ToString
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ICSLOGO", ADODB.DataTypeEnum.adBinary, ADODB.ParameterDirectionEnum.adParamInput, 2147483647, p_oHashIcsValue("ICSLOGO").ToString.Replace("*", "+")))
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    xSQL.Remove(0, xSQL.Length)
                    p_oCmd.Parameters.Delete("ICSLOGO")

                End If

                p_iNbOfCrea += 1
            End If

            m_ImpIcsInDatabase = True
        Catch e As Exception
            Dim oTCmd As ADODB.Command = Nothing
            Dim oCnx As ADODB.Connection = Nothing
            FreeDbContext(oRs, oTCmd, oCnx, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60012]" & e.Message)
            End If
        Finally
            strField = Nothing
            strVal = Nothing
            xSQL = Nothing
            crDate = Nothing
            rndForRandom = Nothing
            strCrDate = Nothing
            strRandom = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------
    Public Function ImplDel(ByRef p_oValues As REQUESTDATA) As Boolean
        ' Deletes the ICS selected on the list page but skips any ICS that MDTMASTER references
        ' for the current entity, or for its attached entities when Entity_Type is 2. The
        ' selection arrives either as NB_REF_ALL "ALL" together with the list query from ImplList,
        ' or as individual references. As with ImplModif, False is returned only after the commit.
        Dim xSQL As New StringBuilder("", 1024)
        Dim xSQLWhere As New StringBuilder("", 512)
        Dim strNbRef As String = ""
        Dim strNbRefRmv As String = ""
        Dim strNbRefAll As String = ""
        Dim strNbRefRq As String = ""
        Dim strNbRefs As New StringBuilder("", 2048)
        Dim realVal() As String = Nothing
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim i, j As Integer
        Dim lTrans As Integer = 0

        ImplDel = True
        Try
            InitCommand(cmd, True)

            cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnxSPDB.Open(Dsn_Fi)
            InitConnection(cnxSPDB)
            cmd.ActiveConnection = cnxSPDB

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, cmd, "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            ' ---------- Preparation de la clause WHERE selon la presence ou non de fille dans l'entité -------------
            If Me.Entity_Type = 2 Then
                xSQLWhere.Append(" AND ( ICS.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("')) ")
            Else
                xSQLWhere.Append(" AND ICS.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' ")
            End If

            ' The NOT IN subquery applies the same entity scope to MDTMASTER, so only MDTMASTER
            ' rows of the current entity (or its attached entities) block a deletion.
            xSQLWhere.Append(" AND ICS.IDICS NOT IN (SELECT IDICS FROM MDTMASTER WHERE ")
            If Me.Entity_Type = 2 Then
                xSQLWhere.Append(" ( MDTMASTER.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' OR MDTMASTER.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("')) ")
            Else
                xSQLWhere.Append(" MDTMASTER.VPNAME = '")
                xSQLWhere.Append(Me.Entity_Name)
                xSQLWhere.Append("' ")
            End If

            xSQLWhere.Append(")")

            ' ---------- RECUPERATION DES VALEURS ------------------------------------------------------------------
            If Not p_oValues.Item("NB_REF") Is Nothing Then
                strNbRef = p_oValues.Item("NB_REF").ToString
            End If
            If Not p_oValues.Item("NB_REF_RMV") Is Nothing Then
                strNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString
            End If
            If Not p_oValues.Item("NB_REF_ALL") Is Nothing Then
                strNbRefAll = p_oValues.Item("NB_REF_ALL").ToString
            End If
            ' NB_REF_RQ holds the encoded query text that ImplList put in nb_ref_rq. It is decoded
            ' with Base64ToTxtEnc before use.
            If Not p_oValues.Item("NB_REF_RQ") Is Nothing Then
                strNbRefRq = Base64ToTxtEnc(p_oValues.Item("NB_REF_RQ").ToString)
            End If

            ' ---------- RECUPERATION DU SQL FROM LES VALEURS -----------------------------------------------------
            goAsyncMode(strNbRefAll, strNbRefRq, strNbRefRmv, strNbRef, strNbRefs, realVal, cmd, "ICS", "ICS.IDICS", "", False)
            ' goAsyncMode is given the four selection values together with strNbRefs and realVal,
            ' which the branches below read. The transaction starts only after it returns, so
            ' every DELETE runs inside that transaction.
            lTrans = cnxSPDB.BeginTrans

            ' With "ALL", the decoded query selects the ids, the scope clause restricts them, and
            ' any ids left in strNbRefs are excluded. An empty query deletes nothing.
            If String.Compare(strNbRefAll, "ALL") = 0 Then
                If Not String.IsNullOrEmpty(strNbRefRq) Then
                    ' ---------- CONSTRUCTION DE LA REQUETE SQL ------------------------------------------------------------
                    xSQL.Append("DELETE FROM ICS ")
                    xSQL.Append(" WHERE ICS.IDICS in (")
                    xSQL.Append(strNbRefRq)
                    xSQL.Append(") ")
                    xSQL.Append(xSQLWhere.ToString)
                    If strNbRefs.Length <> 0 Then
                        xSQL.Append(" and ICS.IDICS not in (")
                        xSQL.Append(strNbRefs.ToString)
                        xSQL.Append(")")
                    End If

                    cmd.CommandText = xSQL.ToString
                    cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If
            Else
                ' Otherwise, each realVal entry from index 1 on holds text with the id after its
                ' first "=". For example, "x=42" gives j = 1 and Substring(2, 2) = "42". CLng
                ' makes a non-numeric id throw. An array with a single entry deletes nothing.
                For i = 1 To realVal.GetLength(0) - 1
                    j = realVal(i).IndexOf("="c)
                    If strNbRefs.Length = 0 Then
                        strNbRefs.Append(CLng(realVal(i).Substring(j + 1, realVal(i).Length - 1 - j)))
                    Else
                        strNbRefs.Append(",")
                        strNbRefs.Append(CLng(realVal(i).Substring(j + 1, realVal(i).Length - 1 - j)))
                    End If

                    ' A DELETE runs whenever the collected ids exceed 2500 characters or the last
                    ' entry is reached. This keeps each IN list bounded, and the builder is
                    ' emptied for the next batch.
                    If strNbRefs.Length > 2500 Or i = realVal.GetLength(0) - 1 Then
                        xSQL.Append("DELETE FROM ICS ")
                        xSQL.Append(" WHERE ICS.IDICS in (")
                        xSQL.Append(strNbRefs.ToString)
                        xSQL.Append(") ")
                        xSQL.Append(xSQLWhere.ToString)

                        cmd.CommandText = xSQL.ToString
                        xSQL.Remove(0, xSQL.Length)
                        cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        strNbRefs.Remove(0, strNbRefs.Length)
                    End If
                Next i
            End If

            cnxSPDB.CommitTrans()
            cmd = Nothing
            cnxSPDB.Close()
            cnxSPDB = Nothing

            ImplDel = False
        Catch e As Exception
            Dim oLstFields As ADODB.Recordset = Nothing
            FreeDbContext(oLstFields, cmd, cnxSPDB, lTrans)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60013]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60013]" & e.Message)
            End If
        Finally
            xSQLWhere = Nothing
            xSQL = Nothing
            strNbRefs = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------
    Public Function ImplGetIcsLogo(ByVal p_strIdIcs As String, Optional ByRef p_oCmd As ADODB.Command = Nothing) As String
        ' Writes the stored logo of one ICS of the current entity to a temporary file named with
        ' the id and "jpeg", and returns its path. It returns "" when the row is missing or has no
        ' logo. When p_oCmd is given, the query runs on that command and no connection is opened
        ' or closed here; otherwise a private connection is used and then closed.
        Dim xSQL As New StringBuilder("", 1024)
        Dim oRs As ADODB.Recordset = Nothing
        Dim cnxSPDB As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim strFile As String = ""
        Dim i As Integer = 0
        Dim lenstr As Long = 0
        Dim padding As String = ""


        ImplGetIcsLogo = ""
        Try
            If p_oCmd Is Nothing Then
                InitCommand(cmd, True)

                cnxSPDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                cnxSPDB.Open(Dsn_Fi)
                InitConnection(cnxSPDB)
                cmd.ActiveConnection = cnxSPDB
            End If

            ' ---------- CONTROLE D'ACCES DE L'UTILISATEUR ---------------------------------------------------------
            If Not IsMdtAccess(Me.Entity_Name, If(p_oCmd Is Nothing, cmd, p_oCmd), "MASTERMDTE") Then
                RaiseComException("IDS_MDTEMASTER_ACCESS_ERROR")
            End If

            xSQL.Append("SELECT ICSLOGO FROM ICS ")
            xSQL.Append(" WHERE ")
            xSQL.Append(" ICS.VPNAME = '")
            xSQL.Append(Me.Entity_Name)
            xSQL.Append("' ")

            xSQL.Append(" AND ICS.IDICS = ")
            xSQL.Append(CLng(p_strIdIcs).ToString)

            If p_oCmd Is Nothing Then
                cmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                oRs = cmd.Execute
            Else
                p_oCmd.CommandText = xSQL.ToString
                xSQL.Remove(0, xSQL.Length)
                oRs = p_oCmd.Execute
            End If


            If Not oRs.EOF Then
                ' A NULL ICSLOGO converts to an empty string, so lenstr is 0 and no file is
                ' written.
                lenstr = oRs.Fields("ICSLOGO").Value.ToString.Length
                If lenstr > 0 Then
                    strFile = Get_TempFileName(IO.Path.GetTempPath(), p_strIdIcs, "jpeg")

                    ' The text is padded with "=" to a multiple of 4 characters before Base64
                    ' decoding. A length of 10 gives i = 2, and "==" is appended to reach 12. A
                    ' length already divisible by 4 gets no padding.
                    While ((lenstr + i) Mod 4) <> 0
                        i += 1
                    End While
                    If i > 0 Then
                        padding = padding.PadRight(i, "="c)
                    End If
                    ' Decodes the same text that ImplCreate, ImplModif and m_ImpIcsInDatabase
                    ' stored through the adBinary parameter, here read back as a string.
                    IO.File.WriteAllBytes(strFile, Convert.FromBase64String(oRs.Fields("ICSLOGO").Value.ToString & padding))
                End If
            End If

            oRs.Close()
            oRs = Nothing
            ' A command supplied by the caller is left to its owner; only the private command and
            ' connection are released here.
            If p_oCmd Is Nothing Then
                cmd = Nothing
                cnxSPDB.Close()
                cnxSPDB = Nothing
            End If

            ImplGetIcsLogo = strFile

        Catch e As Exception
            ' FreeDbContext receives the private cmd and cnxSPDB even when the caller's command
            ' was the one used.
            FreeDbContext(oRs, cmd, cnxSPDB, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[60014]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[60014]" & e.Message)
            End If
        Finally
            xSQL = Nothing
            padding = Nothing
        End Try
    End Function

End Class
