Imports System.Text
Imports ADODB
Imports System.Xml
Imports WEBMONITOR.DbLayer
Imports System.IO
Imports WEBMONITOR.XMLMSG

Partial Public Class ImplWMHST
    Inherits BASE

#Region "Ihm Mobile : Status"
    ' P1.12.0-3 Add IHM Mobile 

    ''' <summary>
    ''' Lecture du statut de la signature du fichier
    ''' </summary>
    Public Function ImplHstMobileStatus(ByVal p_strHstSignId As String, _
                                        ByVal p_strHstComId As String) As String
        ' Each call opens its own connection from Dsn_Fi, with a client-side cursor, and closes it
        ' before returning the XML text.
        Dim m_SqlRequest As New StringBuilder("", 1024)
        Dim m_AdoConnection As New Connection
        Dim m_AdoCommand As New Command
        Dim m_AdoRs As Recordset = Nothing
        Dim m_objXmlHstReply As New StringBuilder("", 4096)
        ImplHstMobileStatus = ""

        Try
            Call InitCommand(m_AdoCommand, True)

            m_AdoConnection.CursorLocation = CursorLocationEnum.adUseClient
            m_AdoConnection.Open(Dsn_Fi)
            Call InitConnection(m_AdoConnection)
            m_AdoCommand.ActiveConnection = m_AdoConnection

            ' The value -1 for the transfer ID selects the short form: only the signer names of
            ' the first two matching statuses, and nothing from the transfer history.
            If p_strHstComId = "-1" Then
                'Signatures du dernier fichier P1.12.0-5
                Call m_TestSecurity(m_AdoCommand, "", p_strHstSignId, "")

                m_SqlRequest.Append("SELECT STATUS_VUNAME FROM WMSTATUS_S_TFI")
                m_SqlRequest.Append(" WHERE REF_TFI = ")
                ' Long.Parse rewrites the ID as plain digits before it is spliced into the SQL; a
                ' non-numeric ID throws and is reported as [26020].
                m_SqlRequest.Append(Long.Parse(p_strHstSignId).ToString())
                ' Only statuses from 11018 to 11027 and from 11031 to 11036 are kept, sorted by
                ' status code so the lowest code fills sign1.
                m_SqlRequest.Append(" AND ((STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027)")
                m_SqlRequest.Append(" OR (STATUS >= 11031 AND STATUS <= 11036))") ' IMT 11031 ,11032 ,11033 
                m_SqlRequest.Append(" ORDER BY STATUS ASC ")
                m_AdoCommand.CommandText = m_SqlRequest.ToString()
                m_SqlRequest.Remove(0, m_SqlRequest.Length)
                m_AdoRs = m_AdoCommand.Execute

                ' The first row fills sign1 and the second fills sign2; sign2 is written even when
                ' empty, e.g. one matching status gives <sign1>name</sign1><sign2></sign2>. With
                ' no row at all the reply stays an empty string.
                If m_AdoRs.EOF = False Then
                    m_objXmlHstReply.Append("<sign1>")
                    m_objXmlHstReply.Append(m_AdoRs.Fields.Item("STATUS_VUNAME").Value.ToString())
                    m_objXmlHstReply.Append("</sign1>")

                    m_AdoRs.MoveNext()
                    m_objXmlHstReply.Append("<sign2>")
                    If m_AdoRs.EOF = False Then
                        m_objXmlHstReply.Append(m_AdoRs.Fields.Item("STATUS_VUNAME").Value.ToString())
                    End If
                    m_objXmlHstReply.Append("</sign2>")
                End If
            Else
                ' Signature file (in signatures de fichier)
                If String.IsNullOrEmpty(p_strHstSignId) = False Then
                    ' m_TestSecurity is called with each given ID before its query part is added;
                    ' an empty ID adds neither the call nor the query.
                    Call m_TestSecurity(m_AdoCommand, "", p_strHstSignId, "")
                    m_SqlRequest.Append("SELECT STATUS,STATUS_DATE,STATUS_VUNAME FROM WMSTATUS_S_TFI")
                    m_SqlRequest.Append(" WHERE REF_TFI = ")
                    m_SqlRequest.Append(Long.Parse(p_strHstSignId).ToString())
                End If
                ' Communication (historique de transfert) 
                If String.IsNullOrEmpty(p_strHstComId) = False Then
                    Call m_TestSecurity(m_AdoCommand, "", "", p_strHstComId)

                    ' When both IDs are given, the two SELECTs are joined by UNION ALL, so rows
                    ' from both tables are kept, duplicates included.
                    If m_SqlRequest.Length > 0 Then
                        m_SqlRequest.Append(" UNION ALL ")
                    End If
                    ' The HST_TRF columns are renamed to STATUS, STATUS_DATE and an empty
                    ' STATUS_VUNAME so that they line up with the signature statuses, and the
                    ' combined set sorts as one timeline by date.
                    m_SqlRequest.Append("SELECT TYPE AS STATUS,DATETIME AS STATUS_DATE,'' AS STATUS_VUNAME FROM HST_TRF")
                    m_SqlRequest.Append(" WHERE IDFICVFS = ")
                    m_SqlRequest.Append(Long.Parse(p_strHstComId).ToString())
                End If
                m_SqlRequest.Append(" ORDER BY STATUS_DATE ASC ")
                m_AdoCommand.CommandText = m_SqlRequest.ToString()
                m_SqlRequest.Remove(0, m_SqlRequest.Length)
                m_AdoRs = m_AdoCommand.Execute

                ' The attributes echo both IDs as received, an empty one included.
                m_objXmlHstReply.Append("<status idsign=""")
                m_objXmlHstReply.Append(p_strHstSignId)
                m_objXmlHstReply.Append(""" idcom=""")
                m_objXmlHstReply.Append(p_strHstComId)
                m_objXmlHstReply.Append(""">")
                While m_AdoRs.EOF = False
                    m_objXmlHstReply.Append("<row>")
                    Call DbDataBinding(m_objXmlHstReply, m_AdoRs, False, False)
                    m_objXmlHstReply.Append("</row>")
                    m_AdoRs.MoveNext()
                End While
                m_objXmlHstReply.Append("</status>")
            End If

            ' Both branches opened m_AdoRs, so it can be closed here whichever path ran.
            m_AdoRs.Close()
            m_AdoRs = Nothing
            m_AdoCommand = Nothing
            m_AdoConnection.Close()
            m_AdoConnection = Nothing
            ImplHstMobileStatus = m_objXmlHstReply.ToString()
        Catch objException As Exception
            ' FreeDbContext gets whatever was created; 0 is passed because no transaction was
            ' begun in this method.
            Call FreeDbContext(m_AdoRs, m_AdoCommand, m_AdoConnection, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[26020]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                Call RaiseComException("[26020]" & objException.Message)
            End If
        Finally
            m_SqlRequest = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lecture de la signature d un fichier de transfert historisé
    ''' </summary>
    ''' <param name="p_strHstId">identifiant du fichier de transfert</param>
    ''' <returns>les statuts de signature et les événements associés</returns>
    Public Function ImplHstSign(ByVal p_strHstId As String) As String
        ' The reply is <hstlist i="ID"> holding the signature statuses in <status>, newest first,
        ' then the matching CPDS events in <evt>.
        Dim m_SqlRequest As New StringBuilder("", 1024)
        Dim m_AdoConnection As New Connection
        Dim m_AdoCommand As New Command
        Dim m_AdoRs As Recordset = Nothing
        Dim m_objXmlHstReply As New StringBuilder("", 4096)
        ImplHstSign = ""

        Try
            Call InitCommand(m_AdoCommand, True)

            m_AdoConnection.CursorLocation = CursorLocationEnum.adUseClient
            m_AdoConnection.Open(Dsn_Fi)
            Call InitConnection(m_AdoConnection)
            m_AdoCommand.ActiveConnection = m_AdoConnection

            ' m_TestSecurity runs with the ID before the first query is built or executed.
            Call m_TestSecurity(m_AdoCommand, "", p_strHstId, "")

            m_objXmlHstReply.Append("<hstlist i=""")
            m_objXmlHstReply.Append(p_strHstId)
            m_objXmlHstReply.Append(""">")


            m_SqlRequest.Append("SELECT STATUS,STATUS_DATE,STATUS_VUNAME FROM WMSTATUS_S_TFI")
            m_SqlRequest.Append(" WHERE REF_TFI = ")
            ' A non-numeric ID throws at Long.Parse before any SQL runs and is reported as
            ' [26005].
            m_SqlRequest.Append(Long.Parse(p_strHstId).ToString())
            m_SqlRequest.Append(" ORDER BY STATUS_DATE DESC ")
            m_AdoCommand.CommandText = m_SqlRequest.ToString()
            m_SqlRequest.Remove(0, m_SqlRequest.Length)
            m_AdoRs = m_AdoCommand.Execute

            m_objXmlHstReply.Append("<status>")
            While m_AdoRs.EOF = False
                m_objXmlHstReply.Append("<row>")
                Call DbDataBinding(m_objXmlHstReply, m_AdoRs, False, False)
                m_objXmlHstReply.Append("</row>")
                m_AdoRs.MoveNext()
            End While
            m_objXmlHstReply.Append("</status>")

            m_AdoRs.Close()
            m_AdoRs = Nothing


            'AJOUT POUR TRAITER LES EVENEMENTS CPDS
            m_SqlRequest.Append("SELECT * from (")
            m_SqlRequest.Append("SELECT EVENT.TYPE_EVT,EVENT.DATETIME_EVT,EVENT.LIBELLE1,EVENT.LIBELLE2,EVENT.LIBELLE3,EVENT.LIBELLE4")
            m_SqlRequest.Append("  FROM EVENT where  NOMMODULE = 'P5CPDS'")
            ' The ID is matched inside LIBELLE1 after a space or a colon and always followed by a
            ' space, e.g. ID 42 matches 'file 42 sent' and 'ID:42 ok' but not '142 ' or '420 ',
            ' and not when 42 ends the text.
            m_SqlRequest.Append(") EVT WHERE EVT.LIBELLE1 like '% ")
            m_SqlRequest.Append(Long.Parse(p_strHstId).ToString())
            m_SqlRequest.Append(" %' OR EVT.LIBELLE1 like '%:")
            m_SqlRequest.Append(Long.Parse(p_strHstId).ToString())
            m_SqlRequest.Append(" %'")
            m_AdoCommand.CommandText = m_SqlRequest.ToString()
            m_SqlRequest.Remove(0, m_SqlRequest.Length)
            m_AdoRs = m_AdoCommand.Execute

            m_objXmlHstReply.Append("<evt>")
            While m_AdoRs.EOF = False
                m_objXmlHstReply.Append("<row>")
                Call DbDataBinding(m_objXmlHstReply, m_AdoRs, False, False)
                m_objXmlHstReply.Append("</row>")
                m_AdoRs.MoveNext()
            End While
            m_objXmlHstReply.Append("</evt>")
            ' The first recordset was already closed, so this one, once closed, leaves nothing
            ' open before the connection closes.
            m_AdoRs.Close()
            m_AdoRs = Nothing


            m_objXmlHstReply.Append("</hstlist>")

            m_AdoCommand = Nothing

            m_AdoConnection.Close()
            m_AdoConnection = Nothing

            ImplHstSign = m_objXmlHstReply.ToString()
        Catch objException As Exception
            Call FreeDbContext(m_AdoRs, m_AdoCommand, m_AdoConnection, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[26005]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                Call RaiseComException("[26005]" & objException.Message)
            End If
        Finally
            m_SqlRequest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one page of transfer history as XML: the field list with the sort, the pagination
    ''' block, then each transfer row with its exit events and signature information.
    ''' </summary>
    Public Function ImplHstTransfert(ByVal p_strWhere As String, _
                                    ByVal p_strCurrentPage As String, _
                                    ByVal p_strPageSize As String, _
                                    ByVal p_strFieldId As String, _
                                    ByVal p_strOrderBy As String, _
                                    ByVal p_iFilterId As Integer) As String
        Dim m_SqlRequest As New StringBuilder("", 1024)
        Dim m_SqlCount As New StringBuilder("", 1024)
        Dim m_AdoConnection As New Connection
        Dim m_AdoCommand As New Command
        Dim m_AdoRs As Recordset = Nothing
        Dim m_objXmlHstHstReply As New StringBuilder("", 8192)
        Dim m_objHtSortedFieldsList As New Hashtable(12)
        Dim m_EnumHtSortedFieldsList As IDictionaryEnumerator = Nothing
        Dim m_TmpStrBuilder As New StringBuilder("", 512)
        ImplHstTransfert = ""

        Try

            Call InitCommand(m_AdoCommand, True)

            m_AdoConnection.CursorLocation = CursorLocationEnum.adUseClient
            m_AdoConnection.Open(Dsn_Fi)
            Call InitConnection(m_AdoConnection)
            m_AdoCommand.ActiveConnection = m_AdoConnection

            ' Formattage du filtre
            If p_iFilterId > 0 Then
                ' FormatRequest writes the conditions of filter p_iFilterId into m_TmpStrBuilder;
                ' appending them to p_strWhere makes them apply to both the count and the data
                ' query. A value of 0 or less adds no stored filter.
                Call FormatRequest(m_AdoCommand, p_iFilterId, m_TmpStrBuilder)
                p_strWhere = p_strWhere & m_TmpStrBuilder.ToString()
            End If

            'Proc sel trf
            If Entity_Name = "$AA$" Then
                ' For entity $AA$ no rights join is made; WHERE 1=1 gives p_strWhere a place to
                ' follow, as the rights conditions do in the other branch.
                m_SqlCount.Append("SELECT count(*) AS NUMELMNT FROM HST_TRF WHERE 1=1 ")
                m_SqlCount.Append(p_strWhere)
            Else
                ' For any other entity a transfer is counted only when a WMRIGHTENTITY row matches
                ' its party, file name, VCNAME, protocol and mode; the data query below repeats
                ' this FROM and WHERE so the page count matches the rows.
                m_SqlCount.Append("SELECT count(*) AS NUMELMNT FROM HST_TRF,WMRIGHTENTITY WHERE ")

                'P1.11.5
                m_SqlCount.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
                ' The CAST to CHAR(8) pads or cuts the HST_TRF values to 8 characters before they
                ' are compared with the rights columns.
                m_SqlCount.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
                ' Prise en compte du XC
                m_SqlCount.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN HST_TRF.VCNAME IS NULL OR HST_TRF.VCNAME = '' THEN '_TRUE_' ELSE CAST(HST_TRF.VCNAME AS CHAR(8)) END ")
                ' In the CASE comparison before this, NULL and '' both become '_TRUE_' on each
                ' side, so an empty VCNAME matches only an empty VCNAME and never a named one.
                m_SqlCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
                m_SqlCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")

                ' m_AddCloison appends what follows IN, and p_strWhere comes after it.
                m_SqlCount.Append(" AND WMRIGHTENTITY.WMREID in ")
                Call m_AddCloison(m_SqlCount)

                m_SqlCount.Append(p_strWhere)
            End If

            'FIELD
            If String.IsNullOrEmpty(p_strFieldId) Then
                'VALEUR PAR DEFAUT SI LES CHAMPS NE SONT PAS RENSEIGNES DANS L'XML
                m_objXmlHstHstReply.Append("<lstfield filedid=""4001"" orderby=""desc"">")
            Else
                ' The requested field ID and order are echoed as received; only the ORDER BY step
                ' below interprets them.
                m_objXmlHstHstReply.Append("<lstfield ")
                m_objXmlHstHstReply.Append("filedid=""")
                m_objXmlHstHstReply.Append(p_strFieldId)
                m_objXmlHstHstReply.Append(""" orderby=""")
                m_objXmlHstHstReply.Append(p_strOrderBy)
                m_objXmlHstHstReply.Append(""">")
            End If
            'FIELD
            ' CONSTRUCTION DE LA REPONSE
            'NOM CHAMP BD
            'CODE CHAMP WM..

            Call m_GetField(m_objHtSortedFieldsList, "HSTTRANSFERT", Nothing, m_objXmlHstHstReply, Nothing, Nothing)

            ' m_GetField, called just before, wrote the HSTTRANSFERT field items into the reply
            ' and filled m_objHtSortedFieldsList, which the ORDER BY step reads, so it must run
            ' first.
            m_objXmlHstHstReply.Append("</lstfield>")

            'FIELD
            If Entity_Name = "$AA$" Then
                m_SqlRequest.Append("SELECT HST_TRF.* FROM HST_TRF WHERE 1=1 ")
                m_SqlRequest.Append(p_strWhere)
            Else
                m_SqlRequest.Append("SELECT HST_TRF.* FROM HST_TRF,WMRIGHTENTITY WHERE ")
                m_SqlRequest.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
                m_SqlRequest.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
                ' Prise en compte du XC
                m_SqlRequest.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN HST_TRF.VCNAME IS NULL OR HST_TRF.VCNAME = '' THEN '_TRUE_' ELSE CAST(HST_TRF.VCNAME AS CHAR(8)) END ")
                m_SqlRequest.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
                m_SqlRequest.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
                m_SqlRequest.Append(" AND WMRIGHTENTITY.WMREID in ")
                Call m_AddCloison(m_SqlRequest)

                m_SqlRequest.Append(p_strWhere)
            End If

            'ORDER
            If String.IsNullOrEmpty(p_strFieldId) Then
                ' Without a field ID the list is sorted newest first.
                m_SqlRequest.Append(" order by HST_TRF.DATETIME DESC")
            Else
                ' The requested field code is looked up among the list's values and the matching
                ' key, a column name, is appended, so only a listed column reaches the SQL; when
                ' nothing matches, no ORDER BY is added.
                m_EnumHtSortedFieldsList = m_objHtSortedFieldsList.GetEnumerator()
                While m_EnumHtSortedFieldsList.MoveNext()
                    If String.Compare(m_EnumHtSortedFieldsList.Value.ToString(), p_strFieldId) = 0 Then
                        m_SqlRequest.Append(" order by HST_TRF.")
                        m_SqlRequest.Append(m_EnumHtSortedFieldsList.Key.ToString())
                        m_SqlRequest.Append(" ")
                        ' Only 'desc', trimmed and compared without case, gives DESC; any other
                        ' value, empty included, sorts ascending.
                        m_SqlRequest.Append(If(String.Compare(Trim(p_strOrderBy), "desc", True) = 0, "DESC", "ASC"))
                    End If
                End While
            End If
            'ORDER

            'PAGINATION
            m_objXmlHstHstReply.Append(GetPagination(p_strCurrentPage, p_strPageSize, m_SqlCount.ToString(), m_AdoCommand, ""))

            ' GetPagination has already run the count query for the pagination block; LimitSql
            ' gets the full query with page size, page and database type to build the command for
            ' the requested page.
            m_AdoCommand.CommandText = LimitSql(m_SqlRequest.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            m_SqlRequest.Remove(0, m_SqlRequest.Length)
            m_AdoRs = m_AdoCommand.Execute

            m_objXmlHstHstReply.Append("<hstlist>")
            ' The same command object serves the per-row lookups below, each overwriting its
            ' CommandText; m_AdoRs is not affected because the connection uses a client-side
            ' cursor.
            If m_AdoRs.EOF = False Then
                While m_AdoRs.EOF = False
                    m_objXmlHstHstReply.Append("<row>")
                    ' After the row's columns, the exit events found by NUMREQINT and the
                    ' signature information for IDFICARCVFS are appended inside the same <row>.
                    Call DbDataBinding(m_objXmlHstHstReply, m_AdoRs, False, False)

                    ' Ajout evenements de retour transfert 005
                    'smaj generation 007 wm gestion des evenements dans une table commune
                    m_objXmlHstHstReply.Append(m_GetEventExitPostTrf(m_AdoRs.Fields.Item("NUMREQINT").Value.ToString(), m_AdoCommand))

                    ' Ajout info de la signature
                    m_objXmlHstHstReply.Append(m_GetInfoSign(m_AdoRs.Fields.Item("IDFICARCVFS").Value.ToString(), m_AdoCommand))

                    m_objXmlHstHstReply.Append("</row>")
                    m_AdoRs.MoveNext()
                End While
            End If
            m_objXmlHstHstReply.Append("</hstlist>")

            m_AdoRs.Close()
            m_AdoRs = Nothing
            m_AdoCommand = Nothing

            m_AdoConnection.Close()
            m_AdoConnection = Nothing

            ImplHstTransfert = m_objXmlHstHstReply.ToString()
        Catch objException As Exception
            ' The transaction level is 0 because this method begins no transaction; the error is
            ' tagged [26014].
            Call FreeDbContext(m_AdoRs, m_AdoCommand, m_AdoConnection, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[26014]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                Call RaiseComException("[26014]" & objException.Message)
            End If
        Finally
            m_SqlRequest = Nothing
            m_EnumHtSortedFieldsList = Nothing
            m_objHtSortedFieldsList = Nothing
            m_TmpStrBuilder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lecture de l'historique de transfert d un fichier
    ''' </summary>
    ''' <param name="p_strHstId">l identifiant du fichier de transfert</param>
    ''' <returns>un liste de transfert</returns>
    ''' <remarks>
    ''' Appels base de données
    ''' ENTITÉS ASSOCIÉES : Transferts
    ''' </remarks>
    Public Function ImplHstCom(ByVal p_strHstId As String) As String
        ' Lists every transfer of the file, newest first and without pagination, each row enriched
        ' in the same way as in ImplHstTransfert.
        Dim m_SqlRequest As New StringBuilder("", 1024)
        Dim m_AdoConnection As New Connection
        Dim m_AdoCommand As New Command
        Dim m_AdoRs As Recordset = Nothing
        Dim m_objXmlHstReply As New StringBuilder("", 4096)
        ImplHstCom = ""
        Try
            Call InitCommand(m_AdoCommand, True)

            m_AdoConnection.CursorLocation = CursorLocationEnum.adUseClient
            m_AdoConnection.Open(Dsn_Fi)
            Call InitConnection(m_AdoConnection)
            m_AdoCommand.ActiveConnection = m_AdoConnection

            ' The ID is passed in the third position, the one ImplHstMobileStatus also uses for a
            ' transfer ID, before any read.
            Call m_TestSecurity(m_AdoCommand, "", "", p_strHstId)

            m_SqlRequest.Append("SELECT HST_TRF.* FROM HST_TRF WHERE IDFICVFS = ")
            ' A non-numeric ID throws here and is reported as [26003].
            m_SqlRequest.Append(Long.Parse(p_strHstId).ToString())
            m_SqlRequest.Append(" ORDER BY HST_TRF.DATETIME DESC")
            m_AdoCommand.CommandText = m_SqlRequest.ToString()
            m_SqlRequest.Remove(0, m_SqlRequest.Length)
            m_AdoRs = m_AdoCommand.Execute

            m_objXmlHstReply.Append("<hstlist i=""")
            m_objXmlHstReply.Append(p_strHstId)
            m_objXmlHstReply.Append(""">")
            While m_AdoRs.EOF = False
                m_objXmlHstReply.Append("<row>")
                Call DbDataBinding(m_objXmlHstReply, m_AdoRs, False, False)

                ' Ajout evenements de retour transfert 005
                'smaj generation 007 wm gestion des evenements dans une table commune
                m_objXmlHstReply.Append(m_GetEventExitPostTrf(m_AdoRs.Fields.Item("NUMREQINT").Value.ToString(), m_AdoCommand))

                ' Ajout info de la signature
                m_objXmlHstReply.Append(m_GetInfoSign(m_AdoRs.Fields.Item("IDFICARCVFS").Value.ToString(), m_AdoCommand))

                m_objXmlHstReply.Append("</row>")
                m_AdoRs.MoveNext()
            End While
            m_objXmlHstReply.Append("</hstlist>")
            m_AdoRs.Close()
            m_AdoRs = Nothing


            m_AdoCommand = Nothing

            m_AdoConnection.Close()
            m_AdoConnection = Nothing

            ImplHstCom = m_objXmlHstReply.ToString()
        Catch objException As Exception
            Call FreeDbContext(m_AdoRs, m_AdoCommand, m_AdoConnection, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[26003]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                Call RaiseComException("[26003]" & objException.Message)
            End If
        Finally
            m_SqlRequest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lecture de la liste des remises pour un fichier de transfert
    ''' </summary>
    ''' <param name="p_strHstId">Identifiant du fichier de transfert</param>
    ''' <returns>Liste de remises pour un fichier de transfert</returns>
    ''' <remarks>Liste des remises pour un fichier de transfert</remarks>
    Public Function ImplPayLstHstRm(ByVal p_strHstId As String, _
                                    ByVal p_strSqlWhere As String, _
                                    ByVal p_strCurrentPage As String, _
                                    ByVal p_strPageSize As String) As String

        ' Pages through the distinct batch and remittance rows linked to the file by PAYCORRID,
        ' inside a transaction that is never committed.
        Dim m_objXmlRmReply As New StringBuilder("", 4096)
        Dim m_SqlCount As New StringBuilder("", 1024)
        Dim m_SqlRequest As New StringBuilder("", 1024)
        Dim m_AdoConnection As New Connection
        Dim m_AdoCommand As New Command
        Dim m_AdoRs As Recordset = Nothing
        Dim m_objTempValues As System.Array
        Dim m_intTempValuesDimIndex As Integer
        Dim m_strTempWork As String
        Dim m_iTransLevel As Integer = 0

        ImplPayLstHstRm = ""
        Try
            Call InitCommand(m_AdoCommand, True)

            m_AdoConnection.CursorLocation = CursorLocationEnum.adUseClient

            ' 03/10/05 ajout isolation driver réseau Oracle 2 tier
            If Dsn_FiType = 1 Then
                ' The isolation level is set before Open, and only when Dsn_FiType is 1, so that
                ' these reads do not wait on rows locked by other transactions.
                m_AdoConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If

            m_AdoConnection.Open(Dsn_Fi)
            Call InitConnection(m_AdoConnection)
            m_AdoCommand.ActiveConnection = m_AdoConnection

            ' BeginTrans returns the nesting level, which is kept so that FreeDbContext can end
            ' the transaction on error.
            m_iTransLevel = m_AdoConnection.BeginTrans()

            Call m_TestSecurity(m_AdoCommand, p_strHstId, "", "")

            ' COMPTAGE DU NOMBRE TOTAL DE RECORDS
            m_SqlCount.Append(" select count(*) AS NUMELMNT from ( ")
            ' The count counts distinct VIR.IDREMISE values, so a remittance with many VIR rows
            ' counts once.
            m_SqlCount.Append("    select distinct VIR.IDREMISE from REMISE,VIR,")
            '20061208 Chgt de Schéma PROD:
            'Table WMCORRID --> PAYCORRID
            'IDFIC = --> IDFIC =
            m_SqlCount.Append("(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            m_SqlCount.Append(Long.Parse(p_strHstId).ToString())
            m_SqlCount.Append(") P WHERE ")
            m_SqlCount.Append(" REMISE.IDREMISE = P.IDREMISE ")
            ' p_strSqlWhere follows the PAYCORRID join condition in both queries, so it has to
            ' begin with a connector such as AND.
            m_SqlCount.Append(p_strSqlWhere)
            m_SqlCount.Append(" AND VIR.IDREMISE=REMISE.IDREMISE ) RC")

            ' SELECTION DES DONNEES 
            m_SqlRequest.Append(" select distinct VIR.IDBATCH,VIR.IDREMISE,VIR.VIR_TYPE,REMISE.STATUS,REMISE.REC_DATE,REMISE.VUNAME,REMISE.FULLVUNAME,REMISE.LIB_REMISE from REMISE,VIR,")
            m_SqlRequest.Append("(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            m_SqlRequest.Append(Long.Parse(p_strHstId).ToString())
            m_SqlRequest.Append(") P WHERE ")
            m_SqlRequest.Append(" REMISE.IDREMISE = P.IDREMISE ")
            m_SqlRequest.Append(p_strSqlWhere)
            m_SqlRequest.Append(" AND VIR.IDREMISE=REMISE.IDREMISE ORDER BY VIR.IDREMISE DESC")

            m_objXmlRmReply.Append(GetPagination(p_strCurrentPage, p_strPageSize, m_SqlCount.ToString(), m_AdoCommand, ""))
            m_AdoCommand.CommandText = m_SqlRequest.ToString()
            m_SqlRequest.Remove(0, m_SqlRequest.Length)
            m_AdoRs = m_AdoCommand.Execute

            ' Paging is done here, not in SQL: for page 3 of 20, Move skips (3 - 1) * 20 = 40 rows
            ' and GetRows reads up to 20 more, rows 41 to 60. Without a page number, the first
            ' page-size rows are read.
            If m_AdoRs.EOF = False Then
                If String.IsNullOrEmpty(p_strCurrentPage) = False Then
                    m_AdoRs.Move((CInt(p_strCurrentPage) - 1) * (CInt(p_strPageSize)))
                    m_objTempValues = m_AdoRs.GetRows(CInt(p_strPageSize))
                Else
                    m_objTempValues = m_AdoRs.GetRows(CInt(p_strPageSize))
                End If
                m_AdoRs.Close()
                m_AdoRs = Nothing
                m_objXmlRmReply.Append("<lsthstrm>")
                ' GetRows returns fields by rows, so dimension 1 counts the rows read, and indexes
                ' 0 to 7 follow the SELECT order from IDBATCH to LIB_REMISE.
                For m_intTempValuesDimIndex = 0 To m_objTempValues.GetLength(1) - 1 Step 1
                    m_objXmlRmReply.Append("<row>")
                    m_objXmlRmReply.Append("<idbatch>")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(0, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("</idbatch>")
                    m_objXmlRmReply.Append("<idremise>")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(1, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("</idremise>")
                    m_objXmlRmReply.Append("<vir_type>")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(2, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("</vir_type>")
                    m_objXmlRmReply.Append("<status>")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(3, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("</status>")
                    ' When the thread locale is 1033 the date is written month first; otherwise it
                    ' is written day first.
                    If GetThreadLocale() = 1033 Then
                        m_strTempWork = CDate(m_objTempValues.GetValue(4, m_intTempValuesDimIndex)).ToString("MM/dd/yyyy")
                    Else
                        m_strTempWork = CDate(m_objTempValues.GetValue(4, m_intTempValuesDimIndex)).ToString("dd/MM/yyyy")
                    End If
                    m_objXmlRmReply.Append("<rec_date>")
                    m_objXmlRmReply.Append(m_strTempWork)
                    m_objXmlRmReply.Append("</rec_date>")
                    m_objXmlRmReply.Append("<vuname>")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(5, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("</vuname>")
                    ' The full name and the label go into CDATA so that their text is not parsed
                    ' as markup.
                    m_objXmlRmReply.Append("<fullvuname><![CDATA[")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(6, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("]]></fullvuname>")
                    m_objXmlRmReply.Append("<lib_remise><![CDATA[")
                    m_objXmlRmReply.Append(m_objTempValues.GetValue(7, m_intTempValuesDimIndex).ToString())
                    m_objXmlRmReply.Append("]]></lib_remise>")
                    m_objXmlRmReply.Append("</row>")
                Next m_intTempValuesDimIndex
                m_objXmlRmReply.Append("</lsthstrm>")
            Else
                ' With no row, only the pagination block is returned, without <lsthstrm>.
                m_AdoRs = Nothing
            End If

            m_AdoCommand = Nothing

            ' RollbackTrans ends the transaction without committing anything.
            m_AdoConnection.RollbackTrans()
            m_AdoConnection.Close()
            m_AdoConnection = Nothing

            ImplPayLstHstRm = m_objXmlRmReply.ToString

        Catch objException As Exception
            ' Passing m_iTransLevel lets FreeDbContext end the open transaction along with the
            ' recordset, command and connection.
            Call FreeDbContext(m_AdoRs, m_AdoCommand, m_AdoConnection, m_iTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                Call RaiseComException("[26006]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                Call RaiseComException("[26006]" & objException.Message)
            End If
        Finally
            m_SqlCount = Nothing
            m_SqlRequest = Nothing
        End Try
    End Function
End Class
