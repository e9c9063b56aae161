' Holds the per-call settings that derived components need: entity, user, data source strings,
' privileges, import configuration, report flags and timeouts. It also has helpers that apply
' those settings to ADODB connections and commands and release them afterwards. Callers set the
' properties before they call any database method, because InitCommand and InitConnection read the
' fields when they run. TIMEOUT follows the timeout in seconds, expressed in milliseconds. A
' single shared semaphore is created once for all instances.
Imports System.Xml
Imports Sage.Eb.Event.Outils

Public Class BASE
    Inherits COMMONPAY.TOOLS

    Private m_strVpName As String = Nothing
    Private m_strVuName As String = Nothing
    Private m_strDSNApp As String = Nothing
    Private m_strDSNFi As String = Nothing
    Private m_iDsnFiType As Short
    Private m_iCPType As Short
    Private m_strCPName As String = Nothing
    Private m_strFullVuName As String = Nothing
    Private m_strFullVpName As String = Nothing
    Private m_iVpNameType As Short
    Private m_strTypeImp As String = Nothing
    Private m_strImpConfigFile As String = Nothing
    Private m_strServiceName As String = Nothing
    Private m_blnAdministratingPrivilege As Boolean = False
    Private m_blnValidatingPrivilege As Boolean = False
    Private m_objDocXmlImpConfigFile As Xml.XPath.XPathDocument = Nothing
    Private m_objNavXmlImpConfigFile As Xml.XPath.XPathNavigator = Nothing
    Private m_blnWriteStackTrace As Boolean = False
    Private m_strFuncName As String = Nothing
    Private m_strExpModExpField As String = Nothing
    ''' <summary>
    ''' Timeout in seconds, 30 by default. InitCommand uses it as the ADODB CommandTimeout, and it
    ''' is multiplied by 1000 to give TIMEOUT.
    ''' </summary>
    Private m_iDbTo As Integer = 30
    ''' <summary>
    ''' Holds statements separated by line feeds. InitConnection runs them on each new connection.
    ''' </summary>
    Private m_strDbSessionInstructions As String = Nothing
    Private m_blnGenRpt As Boolean = False
    Private m_strInstallPath As String = Nothing

    Private m_iGenPdfMode As Integer = 0

    ''' <summary>
    ''' Holds the timeout in milliseconds: 30000 by default, or for example 45000 after Db_To = 45.
    ''' Only the constructor and the Db_To setter keep it in step.
    ''' </summary>
    Public TIMEOUT As Integer
    ''' <summary>
    ''' Shared by every instance, with one slot (initial count 1, maximum 1), so at most one holder
    ''' at a time.
    ''' </summary>
    Public Shared g_Semaphore As System.Threading.Semaphore = Nothing
    Public Sub New()
        TIMEOUT = m_iDbTo * 1000

        ' Two constructors racing here may each build a semaphore. CompareExchange stores only the
        ' first one, and the loser disposes its own copy, so one instance survives.
        If g_Semaphore Is Nothing Then
            Dim l_oSemaphore As New System.Threading.Semaphore(1, 1)
            If System.Threading.Interlocked.CompareExchange(Of System.Threading.Semaphore)(g_Semaphore, l_oSemaphore, Nothing) IsNot Nothing Then
                l_oSemaphore.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every error path goes through here, so callers receive an ApplicationException that carries
    ''' the coded message.
    ''' </summary>
    Public Sub RaiseComException(ByVal p_strErrDesc As String)
        Throw New ApplicationException(p_strErrDesc)
    End Sub


    Public Property Function_Name() As String
        Get
            Return m_strFuncName
        End Get
        Set(ByVal Value As String)
            m_strFuncName = Value
        End Set
    End Property

    Public Property Entity_Name() As String
        Get
            Return m_strVpName
        End Get
        Set(ByVal Value As String)
            m_strVpName = Value
        End Set
    End Property

    Public Property User_Name() As String
        Get
            Return m_strVuName
        End Get
        Set(ByVal Value As String)
            m_strVuName = Value
        End Set
    End Property

    Public Property Dsn_Fi() As String
        Get
            Return m_strDSNFi
        End Get
        Set(ByVal Value As String)
            m_strDSNFi = Value
        End Set
    End Property

    Public Property Dsn_App() As String
        Get
            Return m_strDSNApp
        End Get
        Set(ByVal Value As String)
            m_strDSNApp = Value
        End Set
    End Property

    Public Property Dsn_FiType() As Short
        Get
            Return m_iDsnFiType
        End Get
        Set(ByVal Value As Short)
            m_iDsnFiType = Value
        End Set
    End Property

    Public Property Entity_Type() As Short
        Get
            Return m_iVpNameType
        End Get
        Set(ByVal Value As Short)
            m_iVpNameType = Value
        End Set
    End Property

    Public Property FullUser_Name() As String
        Get
            Return m_strFullVuName
        End Get
        Set(ByVal Value As String)
            m_strFullVuName = Value
        End Set
    End Property

    Public Property FullEntity_Name() As String
        Get
            Return m_strFullVpName
        End Get
        Set(ByVal Value As String)
            m_strFullVpName = Value
        End Set
    End Property

    'WEB FIN
    Public Property Service_Name() As String
        Get
            Return m_strServiceName
        End Get
        Set(ByVal Value As String)
            m_strServiceName = Value
        End Set
    End Property

    'chemin dossier d'installation
    Public Property Install_Path() As String
        Get
            Return m_strInstallPath
        End Get
        Set(ByVal Value As String)
            m_strInstallPath = Value
        End Set
    End Property

    Public Property Validating_Privilege() As Boolean
        Get
            Return m_blnValidatingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnValidatingPrivilege = Value
        End Set
    End Property
    Public Property Administrating_Privilege() As Boolean
        Get
            Return m_blnAdministratingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnAdministratingPrivilege = Value
        End Set
    End Property

    Public Property Type_Imp() As String
        Get
            Return m_strTypeImp
        End Get
        Set(ByVal Value As String)
            ' Accepts only the exact strings "M" or "A", with a case-sensitive comparison. Any
            ' other value raises error 0001 and leaves the previous value unchanged. A Nothing
            ' value fails at Value.ToString before the comparison runs.
            If String.Compare(Value.ToString, "M") = 0 Or String.Compare(Value.ToString, "A") = 0 Then
                m_strTypeImp = Value
            Else
                Call RaiseComException(" [ 0001 ] This property admit only two values M : Manual Or A : Automatic ")
            End If
        End Set
    End Property

    Public Property Imp_ConfigFile() As String
        Get
            Return m_strImpConfigFile
        End Get
        Set(ByVal Value As String)
            m_strImpConfigFile = Value

            ' Setting a path parses the whole XML file at once, so a missing or malformed file
            ' throws here rather than later. An empty or Nothing path leaves the previously loaded
            ' document and navigator in place.
            If Not String.IsNullOrEmpty(m_strImpConfigFile) Then
                m_objDocXmlImpConfigFile = New Xml.XPath.XPathDocument(m_strImpConfigFile)
                m_objNavXmlImpConfigFile = m_objDocXmlImpConfigFile.CreateNavigator
            End If
        End Set
    End Property

    Public Property Exp_ModExpField() As String
        Get
            Return m_strExpModExpField
        End Get
        Set(ByVal Value As String)
            m_strExpModExpField = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until Imp_ConfigFile has been given a non-empty path.
    ''' </summary>
    Public ReadOnly Property NavXmlImpConfigFile() As Xml.XPath.XPathNavigator
        Get
            Return m_objNavXmlImpConfigFile
        End Get
    End Property

    Public Property WriteStackTrace() As Boolean
        Get
            Return m_blnWriteStackTrace
        End Get
        Set(ByVal Value As Boolean)
            m_blnWriteStackTrace = Value
        End Set
    End Property

    Public WriteOnly Property Db_To() As Integer
        Set(ByVal Value As Integer)
            ' Seconds and milliseconds are updated together. For example, 45 gives CommandTimeout
            ' 45 and TIMEOUT 45000.
            m_iDbTo = Value
            TIMEOUT = m_iDbTo * 1000
        End Set
    End Property
    Public Property GenPdf_Mode() As Integer
        Get
            Return m_iGenPdfMode
        End Get
        Set(ByVal Value As Integer)
            m_iGenPdfMode = Value
        End Set
    End Property

    Public WriteOnly Property DbSession_Instructions() As String
        Set(ByVal Value As String)
            ' Write-only. InitConnection is the only code here that reads it.
            m_strDbSessionInstructions = Value
        End Set
    End Property

    Public Property CP_Type() As Short
        Get
            Return m_iCPType
        End Get
        Set(ByVal Value As Short)
            m_iCPType = Value
        End Set
    End Property

    Public Property CP_Name() As String
        Get
            Return m_strCPName
        End Get
        Set(ByVal Value As String)
            m_strCPName = Value
        End Set
    End Property

    Public Property Gen_Rpt() As Boolean
        Get
            Return m_blnGenRpt
        End Get
        Set(ByVal Value As Boolean)
            m_blnGenRpt = Value
        End Set
    End Property


    Public Sub InitConnection(ByRef p_oConn As ADODB.Connection)
        ' Must be called after the connection is open. The text is split on line feeds, and each
        ' line is trimmed and run in order, with blank lines skipped. Trimming also removes the
        ' carriage return, so text such as "A" CR LF "B" runs "A" and then "B".
        If Not String.IsNullOrEmpty(m_strDbSessionInstructions) Then
            Dim l_strInstructions() As String = m_strDbSessionInstructions.Split(Convert.ToChar(10))

            For i As Integer = 0 To l_strInstructions.Length - 1
                If Not String.IsNullOrEmpty(l_strInstructions(i).Trim) Then
                    p_oConn.Execute(l_strInstructions(i).Trim)
                End If
            Next
        End If
    End Sub

    Public Sub InitCommand(ByRef p_oCmd As ADODB.Command, Optional ByVal p_blnPrepared As Boolean = True)
        ' Uses the timeout in seconds. Prepared is true by default, so the provider may compile
        ' the command for reuse.
        p_oCmd.CommandTimeout = m_iDbTo
        p_oCmd.Prepared = p_blnPrepared
    End Sub

    ' Libère les objets passés en paramètre
    Public Sub FreeDbContext(Optional ByRef p_oRs As ADODB.Recordset = Nothing, Optional ByRef p_oCmd As ADODB.Command = Nothing, Optional ByRef p_oConn As ADODB.Connection = Nothing, Optional ByVal p_iTrans As Integer = 0)
        ' Every argument is passed ByRef, so the caller's variables end up as Nothing. An open
        ' recordset is closed before its reference is dropped.
        If p_oRs IsNot Nothing Then
            If p_oRs.State = ADODB.ObjectStateEnum.adStateOpen Then p_oRs.Close()
            p_oRs = Nothing
        End If
        ' The command is only released. Its connection is left to the branch below.
        If p_oCmd IsNot Nothing Then
            p_oCmd = Nothing
        End If
        If p_oConn IsNot Nothing Then
            If p_oConn.State = ADODB.ObjectStateEnum.adStateOpen Then
                ' A non-zero p_iTrans, such as the level returned by BeginTrans, rolls back the
                ' open transaction before the connection closes. Passing 0 closes the connection
                ' without a rollback.
                If p_iTrans Then p_oConn.RollbackTrans()
                p_oConn.Close()
            End If
            p_oConn = Nothing
        End If
    End Sub

End Class
