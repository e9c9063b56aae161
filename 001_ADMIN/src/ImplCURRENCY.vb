Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ADODB

''' <summary>
''' Reads and writes an entity's currency rates (COURS_DEVISE_WEB) and its reference currency
''' (DEVISE_REF_WEB). Each public method opens its own ADODB connection on Dsn_Fi, attaches it to
''' the command, and runs string-built SQL. On an exception it releases what it holds through
''' FreeDbContext and calls RaiseComException with its own code: ImpList 50000, ImplSave 50001,
''' ImplMdfRate 50002, ImplDelDev 50003, m_LstEnt 50004.
''' </summary>
Public Class ImplCURRENCY
    Inherits BASE

    ''' <summary>
    ''' Set once in the constructor from IsSbo1000 and read only by m_LstEnt, where it decides
    ''' whether a type 2 entity gets a partner list.
    ''' </summary>
    Private b1000Compatibility As Boolean 'Mode compatibilite v1000
    ''' <summary>
    ''' Returns the locale identifier of the calling thread; ImpList compares it with 1033 to choose
    ''' month-first or day-first dates.
    ''' </summary>
    Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Integer 'TKT111

    ''' <summary>
    ''' Native export in licence.dll, called with the Cdecl convention and marshalled to a Boolean.
    ''' It is called only from the constructor, so a missing or unloadable DLL surfaces as an
    ''' exception from New.
    ''' </summary>
    <DllImport("licence.dll", EntryPoint:="IsSbo1000", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function IsSbo1000() As Boolean
    End Function

    '------------------
    'Class constructor
    '------------------
    Public Sub New()
        MyBase.New()

        ' The result is fixed for the lifetime of the instance, so m_LstEnt gives the same answer
        ' on every call.
        b1000Compatibility = IsSbo1000()

    End Sub

    '--------------------------------------------------------
    'Retourne la liste des entités de la session (partenaire)
    '--------------------------------------------------------
    Private Function m_LstEnt(ByRef p_oCmd As ADODB.Command) As String


        ' Builds an <lstent> block with one <row> (vpname, nom) per ENTITE row of partner type 2,
        ' 3 or 4, ordered by NOM. It runs on the caller's command, so ActiveConnection must
        ' already be set. ImpList prepends the result to its own XML.
        Dim l_strRes As New System.Text.StringBuilder("", 4096)
        Dim l_strSql As New System.Text.StringBuilder("", 1024)
        Dim l_oRs As ADODB.Recordset = Nothing

        m_LstEnt = ""
        Try
            ' Case choice: when Entity_Name is exactly "$AA$", every partner entity is listed. In
            ' compatibility mode a type 2 entity sees itself and the entities whose ATTACH_ENTITY
            ' names it. Any other caller gets "" and ImpList emits no <lstent> element at all.
            If Entity_Name = "$AA$" Then
                l_strSql.Append("SELECT VPNAME,NOM FROM ENTITE WHERE TYPE_PARTENAIRE IN (2,3,4) ORDER BY NOM ASC")
            ElseIf b1000Compatibility And Entity_Type = 2 Then
                l_strSql.Append("SELECT VPNAME,NOM FROM ENTITE WHERE TYPE_PARTENAIRE IN (2,3,4) AND (VPNAME='")
                ' Single quotes are doubled so the name stays inside the SQL literal, e.g. a'b
                ' becomes a''b.
                l_strSql.Append(Replace(Entity_Name, "'", "''"))
                l_strSql.Append("' OR ATTACH_ENTITY='")
                l_strSql.Append(Replace(Entity_Name, "'", "''"))
                l_strSql.Append("') ORDER BY NOM ASC")
            Else
                m_LstEnt = ""
                Exit Function
            End If

            p_oCmd.CommandText = l_strSql.ToString

            l_oRs = p_oCmd.Execute()

            l_strRes.Append("<lstent>")

            While Not l_oRs.EOF
                l_strRes.Append("<row>")

                l_strRes.Append("<vpname><![CDATA[")
                ' Values go inside CDATA sections, so characters such as < or & in names need no
                ' XML escaping.
                l_strRes.Append(l_oRs.Fields("VPNAME").Value)
                l_strRes.Append("]]></vpname>")

                l_strRes.Append("<nom><![CDATA[")
                l_strRes.Append(l_oRs.Fields("NOM").Value)
                l_strRes.Append("]]></nom>")

                l_strRes.Append("</row>")

                l_oRs.MoveNext()
            End While

            l_strRes.Append("</lstent>")

            l_oRs.Close()
            l_oRs = Nothing

            m_LstEnt = l_strRes.ToString

        Catch ex As System.Exception
            ' Only the recordset is released here. The command and its connection belong to the
            ' caller, so Nothing is passed for both, along with 0 because no transaction is
            ' opened.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            ' The flag is set on the first failure. Only that first error carries the stack trace
            ' inside an XML comment; every later error carries just the message.
            If WriteStackTrace = False Then
                'récursivité controlée évite le crash sous windows
                WriteStackTrace = True
                RaiseComException("[50004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[50004]" & ex.Message)
            End If
        Finally
            l_strSql = Nothing
        End Try

    End Function

    '--------------------------------------------
    ' Retourne la liste paginée des cours
    ' de devises de l'entité
    '--------------------------------------------
    Public Function ImpList(ByVal p_strVpName As String, ByVal p_strPageSize As String, ByVal p_strCurrentPage As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

        ' Returns one page of an entity's rates as XML. The order is: optional <lstent>, a
        ' <values> block, the pagination markup from GetPagination, <lstcur> with the rows, then
        ' <devref>. p_strCurrentPage and p_strPageSize go through CInt once rows exist, so
        ' non-numeric text fails with error 50000. An empty p_strPageSize fails the same way.
        Dim l_strResult As New System.Text.StringBuilder("", 4096)
        Dim l_strPagin As New System.Text.StringBuilder("", 1024)
        Dim l_strSql As New System.Text.StringBuilder("", 1024)
        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_vArray As Array
        Dim ElemIndex As Integer
        Dim l_strTmp As New System.Text.StringBuilder("", 256)
        Dim l_strVpName As String
        ' Entity_Name is the default entity, and a non-empty p_strVpName overrides it. The chosen
        ' name is quote-doubled once and then reused in every query below.
        l_strVpName = Entity_Name

        ImpList = ""
        Try
            InitCommand(l_oCmd, True)

            ' The cursor location is set before Open so recordsets from this connection are
            ' client-side, which supports the Move and GetRows paging below.
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi, "", "", -1)

            InitConnection(l_oConn)

            'Accroche la connection à la commande
            l_oCmd.ActiveConnection = l_oConn

            If Not String.IsNullOrEmpty(p_strVpName) Then
                l_strVpName = p_strVpName
            End If
            l_strVpName = Replace(l_strVpName, "'", "''")

            ' Construit la liste des entités
            l_strResult.Append(m_LstEnt(l_oCmd))

            ' The count query uses the same VPNAME filter as the row query, so the page count
            ' GetPagination computes matches the rows listed.
            l_strPagin.Append("SELECT COUNT(*) AS NUMELMNT FROM COURS_DEVISE_WEB WHERE VPNAME = '")
            l_strPagin.Append(l_strVpName)
            l_strPagin.Append("'")

            l_strSql.Append("SELECT DEVISE,COURS,MAJDATE,MAJSTATUS FROM COURS_DEVISE_WEB WHERE VPNAME = '")
            l_strSql.Append(l_strVpName)
            l_strSql.Append("' ORDER BY DEVISE ASC")

            l_strResult.Append("<values>")
            l_strResult.Append("<nb_ref><![CDATA[")
            ' The three selection counters are echoed back unchanged, except that nb_ref_all is
            ' trimmed. They mirror the first three parameters of ImplDelDev.
            l_strResult.Append(p_strNbRef.ToString)
            l_strResult.Append("]]></nb_ref>")
            l_strResult.Append("<nb_ref_rmv><![CDATA[")
            l_strResult.Append(p_strNbRefRmv.ToString)
            l_strResult.Append("]]></nb_ref_rmv>")
            l_strResult.Append("<nb_ref_all><![CDATA[")
            l_strResult.Append(p_NbRefAll.Trim)
            l_strResult.Append("]]></nb_ref_all>")

            l_strResult.Append("<nb_ref_rq><![CDATA[")
            ' nb_ref_rq carries the entity's DEVISE query encoded with TxtToBase64. ImplDelDev
            ' receives this value as p_strNbRefRq and decodes it with Base64ToTxt.
            l_strTmp.Append("SELECT DEVISE AS NUMELMNT FROM COURS_DEVISE_WEB WHERE VPNAME = '")
            l_strTmp.Append(l_strVpName)
            l_strTmp.Append("'")
            l_strResult.Append(TxtToBase64(l_strTmp.ToString))
            l_strResult.Append("]]></nb_ref_rq>")

            l_strResult.Append("</values>")
            l_strResult.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strPagin.ToString, l_oCmd, ""))

            l_oCmd.CommandText = l_strSql.ToString
            ' The builder is emptied right after its text is copied into the command, so it can be
            ' reused for the DEVISE_REF_WEB query.
            l_strSql.Remove(0, l_strSql.Length)
            l_oRs = l_oCmd.Execute()

            If Not l_oRs.EOF Then

                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Worked example: page 3 with size 20 gives Move(40), skipping rows 1 to 40.
                    ' GetRows(20) then reads rows 41 to 60, or fewer if the recordset ends sooner.
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_vArray = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    ' An empty current page means the first page.
                    l_vArray = l_oRs.GetRows(CInt(p_strPageSize))
                End If

                l_oRs.Close()
                l_oRs = Nothing

                l_strResult.Append("<lstcur>")

                ' GetRows returns an array indexed (field, row), so dimension 1 is the number of
                ' rows read. Field indexes 0 to 3 follow the SELECT order DEVISE, COURS, MAJDATE,
                ' MAJSTATUS.
                For ElemIndex = 0 To l_vArray.GetLength(1) - 1
                    l_strResult.Append("<row>")

                    l_strResult.Append("<dev>")
                    l_strResult.Append(l_vArray.GetValue(0, ElemIndex).ToString)
                    l_strResult.Append("</dev>")

                    l_strResult.Append("<cours>")
                    ' The rate goes through AmountToDbl and is rounded to 5 decimals, e.g.
                    ' 1.234567891 gives 1.23457. Appending a Double formats it with the current
                    ' culture, so the decimal separator follows that culture.
                    l_strResult.Append(Math.Round(MyBase.AmountToDbl(l_vArray.GetValue(1, ElemIndex).ToString), 5))
                    l_strResult.Append("</cours>")

                    ' A thread locale of 1033 gets month-first dates (MM/dd/yyyy). Any other
                    ' locale gets day-first dates (dd/MM/yyyy), both with a four-digit year.
                    If GetThreadLocale() = 1033 Then 'TKT111
                        l_strResult.Append("<date>")
                        l_strResult.Append(CDate(l_vArray.GetValue(2, ElemIndex)).ToString("MM/dd/yyyy"))
                        l_strResult.Append("</date>")
                    Else
                        l_strResult.Append("<date>")
                        l_strResult.Append(CDate(l_vArray.GetValue(2, ElemIndex)).ToString("dd/MM/yyyy"))
                        l_strResult.Append("</date>")
                    End If

                    l_strResult.Append("<devname><![CDATA[")
                    ' The display name is looked up from the DEVISE code through
                    ' GetNameFromIsoCurrencyCode in the base class.
                    l_strResult.Append(MyBase.GetNameFromIsoCurrencyCode(l_vArray.GetValue(0, ElemIndex).ToString))
                    l_strResult.Append("]]></devname>")

                    '20080318 Eviter undefined 
                    If CBool(l_vArray.GetValue(3, ElemIndex)) Then
                        l_strResult.Append("<s>1</s>")
                    Else
                        l_strResult.Append("<s>0</s>")
                    End If

                    l_strResult.Append("</row>")
                Next

                l_strResult.Append("</lstcur>")
            Else
                ' With no rate rows, no <lstcur> element is written at all, so readers must treat
                ' a missing element as an empty list.
                l_oRs = Nothing
            End If

            ' Reference currency: only the first row is read, and <devref> stays empty when the
            ' entity has none.
            l_strSql.Append("SELECT DEVISE FROM DEVISE_REF_WEB WHERE VPNAME = '")
            l_strSql.Append(l_strVpName)
            l_strSql.Append("'")
            l_oCmd.CommandText = l_strSql.ToString

            l_oRs = l_oCmd.Execute()

            l_strResult.Append("<devref>")

            If Not l_oRs.EOF Then
                l_strResult.Append(l_oRs.Fields("DEVISE").Value.ToString)
            End If

            l_strResult.Append("</devref>")

            l_oRs = Nothing
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

            l_strPagin = Nothing
            l_strSql = Nothing
            l_strTmp = Nothing

            ImpList = l_strResult.ToString

        Catch ex As System.Exception
            ' ImpList opens no transaction, so 0 is passed as the transaction level.
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)

            l_strPagin = Nothing
            l_strSql = Nothing
            l_strTmp = Nothing

            If WriteStackTrace = False Then
                'récursivité controlée évite le crash sous windows
                WriteStackTrace = True
                RaiseComException("[50000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[50000]" & ex.Message)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Stores the reference currency and adds missing currencies inside one transaction.
    ''' p_strLstDev is a semicolon-separated list of codes, e.g. "EUR;USD" gives two lookups and at
    ''' most two inserts.
    ''' </summary>
    Public Sub ImplSave(ByVal p_strLstDev As String, ByVal p_strDevRef As String, ByVal p_strVpName As String)

        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_Array() As String
        Dim DevIndex As Integer
        Dim l_lngTrans As Integer
        Dim l_strSql As New System.Text.StringBuilder("", 256)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_strVpName As String
        l_strVpName = Entity_Name

        Try

            InitCommand(l_oCmd, True)

            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi, "", "", -1)

            InitConnection(l_oConn)

            'Accroche la connection à la commande
            l_oCmd.ActiveConnection = l_oConn

            ' BeginTrans returns the transaction nesting level. It is kept so the catch block can
            ' hand it to FreeDbContext.
            l_lngTrans = l_oConn.BeginTrans()

            If Not String.IsNullOrEmpty(p_strVpName) Then
                l_strVpName = p_strVpName
            End If
            l_strVpName = Replace(l_strVpName, "'", "''")

            'enregistre la devise de ref

            If Not String.IsNullOrEmpty(p_strDevRef) Then
                ' When the entity already has exactly this reference currency, the lookup finds a
                ' row and nothing is written.
                l_strSql.Append(" SELECT DEVISE FROM DEVISE_REF_WEB WHERE VPNAME = '")
                l_strSql.Append(l_strVpName)
                l_strSql.Append("' AND DEVISE = '")
                l_strSql.Append(Replace(p_strDevRef, "'", "''"))
                l_strSql.Append("'")
                l_oCmd.CommandText = l_strSql.ToString
                l_oRs = l_oCmd.Execute()
                l_strSql.Remove(0, l_strSql.Length)

                If l_oRs.EOF Then

                    ' Otherwise every existing reference row for the entity is deleted before the
                    ' insert, so this path leaves a single reference row for the entity.
                    l_strSql.Append("DELETE FROM DEVISE_REF_WEB WHERE VPNAME = '")
                    l_strSql.Append(l_strVpName)
                    l_strSql.Append("'")
                    l_oCmd.CommandText = l_strSql.ToString
                    l_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)

                    l_strSql.Append("INSERT INTO DEVISE_REF_WEB (VPNAME,DEVISE) VALUES ('")
                    l_strSql.Append(l_strVpName)
                    l_strSql.Append("','")
                    l_strSql.Append(Replace(p_strDevRef, "'", "''"))
                    l_strSql.Append("')")

                    l_oCmd.CommandText = l_strSql.ToString
                    l_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)

                End If

                l_oRs.Close()
                l_oRs = Nothing
            End If

            If Not String.IsNullOrEmpty(p_strLstDev) Then
                ' Split keeps empty entries: "EUR;" yields "EUR" and "", and the empty code is
                ' looked up and inserted like any other.
                l_Array = p_strLstDev.Split(";"c)

                For DevIndex = 0 To l_Array.GetLength(0) - 1

                    l_strSql.Append(" SELECT DEVISE FROM COURS_DEVISE_WEB WHERE VPNAME = '")
                    l_strSql.Append(l_strVpName)
                    l_strSql.Append("' AND DEVISE = '")
                    l_strSql.Append(Replace(l_Array(DevIndex).ToString, "'", "''"))
                    l_strSql.Append("'")

                    l_oCmd.CommandText = l_strSql.ToString
                    l_oRs = l_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)

                    ' A code not yet present is inserted with COURS 1. Codes already present keep
                    ' their rate, so saving the same list twice adds nothing the second time.
                    If l_oRs.EOF Then
                        l_strSql.Append("INSERT INTO COURS_DEVISE_WEB (VPNAME,DEVISE,COURS) VALUES ('")
                        l_strSql.Append(l_strVpName)
                        l_strSql.Append("','")
                        l_strSql.Append(Replace(l_Array(DevIndex).ToString, "'", "''"))
                        l_strSql.Append("',1)")

                        l_oCmd.CommandText = l_strSql.ToString
                        l_oCmd.Execute()
                        l_strSql.Remove(0, l_strSql.Length)
                    End If

                    l_oRs.Close()
                    l_oRs = Nothing
                Next
            End If

            ' The commit runs only after every statement above has succeeded. Any exception goes
            ' to the catch block with l_lngTrans instead.
            l_oConn.CommitTrans()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

            l_strSql = Nothing

        Catch ex As System.Exception
            l_strSql = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_lngTrans)

            If WriteStackTrace = False Then
                'récursivité controlée évite le crash sous windows
                WriteStackTrace = True
                RaiseComException("[50001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[50001]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets one currency's rate for the entity with a single UPDATE, run outside any transaction. A
    ''' code with no matching row updates nothing and raises no error.
    ''' </summary>
    Public Sub ImplMdfRate(ByVal p_strDev As String, ByVal p_strRate As String, ByVal p_strVpName As String)

        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command

        Dim l_strSql As New System.Text.StringBuilder("", 256)
        Dim l_strVpName As String
        l_strVpName = Entity_Name
        Try
            InitCommand(l_oCmd, True)

            If Not String.IsNullOrEmpty(p_strVpName) Then
                l_strVpName = p_strVpName
            End If
            l_strVpName = Replace(l_strVpName, "'", "''")

            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi, "", "", -1)

            InitConnection(l_oConn)

            'Accroche la connection à la commande
            l_oCmd.ActiveConnection = l_oConn

            l_strSql.Append("UPDATE COURS_DEVISE_WEB SET COURS=")
            ' The rate is parsed and written back with the invariant culture, so the SQL always
            ' uses '.' as the decimal separator. For example, "1.5" becomes 1.5. "1,5" is rejected
            ' because NumberStyles.Float does not allow a thousands separator, and the
            ' FormatException is reported as 50002.
            l_strSql.Append(Double.Parse(p_strRate, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            l_strSql.Append(" WHERE DEVISE = '")
            l_strSql.Append(Replace(p_strDev, "'", "''"))
            l_strSql.Append("' AND VPNAME = '")
            l_strSql.Append(l_strVpName)
            l_strSql.Append("'")
            l_oCmd.CommandText = l_strSql.ToString
            l_oCmd.Execute()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

            l_strSql = Nothing

        Catch ex As System.Exception
            l_strSql = Nothing
            ' This method holds no recordset and opens no transaction, so Nothing and 0 are
            ' passed.
            FreeDbContext(Nothing, l_oCmd, l_oConn, 0)

            If WriteStackTrace = False Then
                'récursivité controlée évite le crash sous windows
                WriteStackTrace = True
                RaiseComException("[50002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[50002]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes rates for the entity inside one transaction, driven by the selection state ImpList
    ''' echoes back: the three counters and the Base64 query. goAsyncMode receives these along with
    ''' the table, key column and quote character. Its outputs, strInClause and l_arrKey, decide
    ''' what is deleted.
    ''' </summary>
    Public Sub ImplDelDev(ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strNbRefRq As String, ByVal p_strVpName As String)

        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSql As New System.Text.StringBuilder("", 256)
        Dim strInClause As New System.Text.StringBuilder("", 3072)
        Dim l_arrKey() As String = Nothing
        Dim ElemIndex As Integer
        Dim IntPos As Integer
        Dim l_lngTrans As Integer
        Dim l_strVpName As String
        l_strVpName = Entity_Name
        Try
            InitCommand(l_oCmd, True)

            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi, "", "", -1)

            InitConnection(l_oConn)

            'Accroche la connection à la commande
            l_oCmd.ActiveConnection = l_oConn

            l_lngTrans = l_oConn.BeginTrans()

            ' Parameters passed as Nothing are turned into "", so goAsyncMode and String.Compare
            ' always see a string.
            If p_strNbRef Is Nothing Then p_strNbRef = ""
            If p_strNbRefRmv Is Nothing Then p_strNbRefRmv = ""
            If p_strNbRefAll Is Nothing Then p_strNbRefAll = ""
            If p_strNbRefRq Is Nothing Then p_strNbRefRq = ""

            If Not String.IsNullOrEmpty(p_strVpName) Then
                l_strVpName = p_strVpName
            End If
            l_strVpName = Replace(l_strVpName, "'", "''")

            ' The decoded text is only tested for emptiness. When it is not empty, it is replaced
            ' by this entity's own DEVISE query, which becomes the subquery of the ALL branch.
            p_strNbRefRq = Base64ToTxt(p_strNbRefRq)
            If Not String.IsNullOrEmpty(p_strNbRefRq) Then
                p_strNbRefRq = "SELECT DEVISE AS NUMELMNT FROM COURS_DEVISE_WEB WHERE VPNAME = '" & l_strVpName & "'"
            End If

            goAsyncMode(p_strNbRefAll, p_strNbRefRq, p_strNbRefRmv, p_strNbRef, strInClause, l_arrKey, l_oCmd, "COURS_DEVISE_WEB", "COURS_DEVISE_WEB.DEVISE", "'", False)

            ' The comparison is exact and case-sensitive, so only "ALL" takes this branch. It
            ' deletes every rate the subquery returns, except any codes goAsyncMode placed in
            ' strInClause. With an empty query it deletes nothing.
            If String.Compare(p_strNbRefAll, "ALL") = 0 Then

                If Not String.IsNullOrEmpty(p_strNbRefRq) Then

                    l_strSql.Append("DELETE FROM COURS_DEVISE_WEB ")

                    l_strSql.Append(" WHERE COURS_DEVISE_WEB.VPNAME = '")
                    l_strSql.Append(l_strVpName)
                    l_strSql.Append("'")

                    l_strSql.Append(" AND COURS_DEVISE_WEB.DEVISE in (")
                    l_strSql.Append(p_strNbRefRq)
                    l_strSql.Append(")")

                    If strInClause.Length <> 0 Then

                        l_strSql.Append(" and COURS_DEVISE_WEB.DEVISE not in (")
                        l_strSql.Append(strInClause.ToString)
                        l_strSql.Append(")")

                    End If

                    l_oCmd.CommandText = l_strSql.ToString
                    l_oCmd.Execute()

                    l_strSql.Remove(0, l_strSql.Length)
                End If
            Else
                ' l_arrKey must have been set by goAsyncMode on this path, and entry 0 is skipped.
                ' Each later entry contributes the text after its first '=', e.g. "k=EUR" gives
                ' EUR. An entry without '=' gives IndexOf -1, so the whole entry is used.
                For ElemIndex = 1 To l_arrKey.GetLength(0) - 1
                    IntPos = l_arrKey(ElemIndex).IndexOf("="c)

                    If strInClause.Length = 0 Then
                        strInClause.Append("'")
                        strInClause.Append(Replace(l_arrKey(ElemIndex).Substring(IntPos + 1, l_arrKey(ElemIndex).Length - 1 - IntPos), "'", "''"))
                        strInClause.Append("'")
                    Else
                        strInClause.Append(",")
                        strInClause.Append("'")
                        strInClause.Append(Replace(l_arrKey(ElemIndex).Substring(IntPos + 1, l_arrKey(ElemIndex).Length - 1 - IntPos), "'", "''"))
                        strInClause.Append("'")
                    End If

                    ' A DELETE runs once the quoted list passes 2500 characters or the last entry
                    ' is reached. For example, a three-entry array processes entries 1 and 2 and
                    ' deletes after entry 2 at the latest. An array of one entry deletes nothing.
                    If strInClause.Length > 2500 Or ElemIndex = l_arrKey.GetLength(0) - 1 Then

                        l_strSql.Append("DELETE FROM COURS_DEVISE_WEB ")

                        l_strSql.Append(" WHERE COURS_DEVISE_WEB.VPNAME = '")
                        l_strSql.Append(l_strVpName)
                        l_strSql.Append("' and COURS_DEVISE_WEB.DEVISE in (")
                        l_strSql.Append(strInClause.ToString)
                        l_strSql.Append(") ")

                        l_oCmd.CommandText = l_strSql.ToString
                        l_oCmd.Execute()

                        l_strSql.Remove(0, l_strSql.Length)
                    End If
                Next
            End If

            ' The commit comes only after every DELETE has succeeded.
            l_oConn.CommitTrans()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

            l_strSql = Nothing

        Catch ex As System.Exception
            l_strSql = Nothing
            ' l_lngTrans is passed so FreeDbContext receives the transaction level opened above.
            FreeDbContext(Nothing, l_oCmd, l_oConn, l_lngTrans)

            If WriteStackTrace = False Then
                'récursivité controlée évite le crash sous windows
                WriteStackTrace = True
                RaiseComException("[50003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[50003]" & ex.Message)
            End If
        End Try
    End Sub

End Class
