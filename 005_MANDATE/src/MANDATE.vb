' Acts as the COM entry point of the component. Callers set context values on this object, then
' ask it for one of five helper objects. Each accessor builds its helper on the first call and
' copies a subset of the current context into it through the helper's write-only properties. It
' then caches the helper in a private field and returns that same instance on every later call.
' The copy happens only once, so every context property a helper needs must be set before its
' accessor is first called. Later changes here never reach a helper that already exists.
Imports System.Runtime.InteropServices
''' <summary>
''' ClassInterfaceType.None means COM clients see only the members of _MANDATE. The Guid and ProgId
''' fix the identity under which the class is registered and created.
''' </summary>
<Guid("B61E6D98-34DF-47c3-965B-2837EDE1CD51"), ClassInterface(ClassInterfaceType.None), ProgId("MANDATE.MANDATE")>
Public Class MANDATE
    Implements _MANDATE
    ''' <summary>
    ''' Cached helpers, one per accessor. Each stays Nothing until its accessor is first called and
    ''' is then reused for the life of this object.
    ''' </summary>
    Private m_objIdCreanSepa As IDCREANSEPA = Nothing
    Private m_objMdte As MDTE = Nothing
    Private m_objThirdparty As BENEF = Nothing
    Private m_objParameters As PARAM = Nothing
    Private m_objUtil As UTIL = Nothing

    ''' <summary>
    ''' Context values stored by the properties below and copied into helpers when they are created.
    ''' If never set, strings stay Nothing, the numeric fields stay zero and the Boolean fields stay
    ''' False.
    ''' </summary>
    Private m_strEntityName As String = Nothing
    Private m_strUserName As String = Nothing
    Private m_strFunctionName As String = Nothing
    Private m_strDsnFi As String = Nothing
    Private m_iDsnFiType As Short
    Private m_strFullUserName As String = Nothing
    Private m_strFullEntityName As String = Nothing
    Private m_strServiceName As String = Nothing
    Private m_blnAdministratingPrivilege As Boolean
    Private m_blnValidatingPrivilege As Boolean
    Private m_strInstallPath As String = Nothing
    Private m_strDsn As String = Nothing
    Private m_iDbTO As Integer
    Private m_strDbSessionInstructions As String = Nothing
    Private m_iEntityType As Short

    ''' <summary>
    ''' Declared without an As clause, so the helper comes back typed as Object and callers bind to
    ''' it late. The Is Nothing test makes creation happen once. This helper receives
    ''' ValidatingPrivilege but not InstallPath.
    ''' </summary>
    Public Function ICS() Implements _MANDATE.ICS
        If m_objIdCreanSepa Is Nothing Then
            m_objIdCreanSepa = New IDCREANSEPA()
            m_objIdCreanSepa.EntityName = Me.EntityName
            m_objIdCreanSepa.FullEntityName = Me.FullEntityName
            m_objIdCreanSepa.UserName = Me.UserName
            m_objIdCreanSepa.DsnFi = Me.DsnFi
            m_objIdCreanSepa.FullUserName = Me.FullUserName
            m_objIdCreanSepa.DbTO = Me.DbTO
            m_objIdCreanSepa.DbSessionInstructions = Me.DbSessionInstructions
            m_objIdCreanSepa.ValidatingPrivilege = Me.ValidatingPrivilege
            m_objIdCreanSepa.DsnFiType = Me.DsnFiType
            m_objIdCreanSepa.EntityType = Me.EntityType
        End If
        ICS = m_objIdCreanSepa
    End Function

    ''' <summary>
    ''' Follows the same lazy pattern as ICS, and is the only accessor that passes InstallPath. MDTE
    ''' also exposes GenRpt and GenPdfMode, which are not set here, so they change only if a caller
    ''' sets them on the returned object.
    ''' </summary>
    Public Function MDT() Implements _MANDATE.MDT
        If m_objMdte Is Nothing Then
            m_objMdte = New MDTE()
            m_objMdte.EntityName = Me.EntityName
            m_objMdte.FullEntityName = Me.FullEntityName
            m_objMdte.UserName = Me.UserName
            m_objMdte.FullUserName = Me.FullUserName
            m_objMdte.DsnFi = Me.DsnFi
            m_objMdte.DsnFiType = Me.DsnFiType
            m_objMdte.DbTO = Me.DbTO
            m_objMdte.ValidatingPrivilege = Me.ValidatingPrivilege
            m_objMdte.DbSessionInstructions = Me.DbSessionInstructions
            m_objMdte.EntityType = Me.EntityType
            m_objMdte.InstallPath = Me.InstallPath
        End If
        MDT = m_objMdte
    End Function

    ''' <summary>
    ''' Returns the cached UTIL helper. Unlike ICS and MDT, it is not given ValidatingPrivilege.
    ''' </summary>
    Public Function USR() Implements _MANDATE.USR
        If m_objUtil Is Nothing Then
            m_objUtil = New UTIL()
            m_objUtil.EntityName = Me.EntityName
            m_objUtil.FullEntityName = Me.FullEntityName
            m_objUtil.UserName = Me.UserName
            m_objUtil.FullUserName = Me.FullUserName
            m_objUtil.DsnFi = Me.DsnFi
            m_objUtil.DsnFiType = Me.DsnFiType
            m_objUtil.DbTO = Me.DbTO
            m_objUtil.DbSessionInstructions = Me.DbSessionInstructions
            m_objUtil.EntityType = Me.EntityType
        End If
        USR = m_objUtil
    End Function

    ''' <summary>
    ''' Returns the cached BENEF helper, which receives the smallest context set: FullEntityName,
    ''' FullUserName and DsnFiType are not copied.
    ''' </summary>
    Public Function THIRDPARTY() Implements _MANDATE.THIRDPARTY
        If m_objThirdparty Is Nothing Then
            m_objThirdparty = New BENEF()
            m_objThirdparty.EntityName = Me.EntityName
            m_objThirdparty.UserName = Me.UserName
            m_objThirdparty.DsnFi = Me.DsnFi
            m_objThirdparty.DbTO = Me.DbTO
            m_objThirdparty.EntityType = Me.EntityType
            m_objThirdparty.DbSessionInstructions = Me.DbSessionInstructions
        End If
        THIRDPARTY = m_objThirdparty
    End Function

    ''' <summary>
    ''' Returns the cached PARAM helper. It gets everything the UTIL helper gets except
    ''' FullUserName, which PARAM has no property for.
    ''' </summary>
    Public Function PARAMETERS() Implements _MANDATE.PARAMETERS
        If m_objParameters Is Nothing Then
            m_objParameters = New PARAM()
            m_objParameters.EntityName = Me.EntityName
            m_objParameters.FullEntityName = Me.FullEntityName
            m_objParameters.UserName = Me.UserName
            m_objParameters.DsnFi = Me.DsnFi
            m_objParameters.DsnFiType = Me.DsnFiType
            m_objParameters.DbTO = Me.DbTO
            m_objParameters.EntityType = Me.EntityType
            m_objParameters.DbSessionInstructions = Me.DbSessionInstructions
        End If

        PARAMETERS = m_objParameters
    End Function

    ''' <summary>
    ''' The context properties are plain stored values with no validation. An empty or Nothing value
    ''' is kept as given and passed on to helpers unchanged.
    ''' </summary>
    Public Property EntityName As String Implements _MANDATE.EntityName
        Get
            EntityName = m_strEntityName
        End Get
        Set(value As String)
            m_strEntityName = value
        End Set
    End Property

    Public Property UserName As String Implements _MANDATE.UserName
        Get
            UserName = m_strUserName
        End Get
        Set(value As String)
            m_strUserName = value
        End Set
    End Property

    Public Property FunctionName As String Implements _MANDATE.FunctionName
        Get
            FunctionName = m_strFunctionName
        End Get
        Set(value As String)
            m_strFunctionName = value
        End Set
    End Property

    Public Property DsnFi As String Implements _MANDATE.DsnFi
        Get
            DsnFi = m_strDsnFi
        End Get
        Set(value As String)
            m_strDsnFi = value
        End Set
    End Property


    ''' <summary>
    ''' Typed Short, so a value must fit in -32768 to 32767. Assigning a wider number outside that
    ''' range raises an overflow when it is converted.
    ''' </summary>
    Public Property DsnFiType As Short Implements _MANDATE.DsnFiType
        Get
            DsnFiType = m_iDsnFiType
        End Get
        Set(value As Short)
            m_iDsnFiType = value
        End Set
    End Property

    Public Property EntityType As Short Implements _MANDATE.EntityType
        Get
            EntityType = m_iEntityType
        End Get
        Set(value As Short)
            m_iEntityType = value
        End Set
    End Property

    Public Property FullUserName As String Implements _MANDATE.FullUserName
        Get
            FullUserName = m_strFullUserName
        End Get
        Set(value As String)
            m_strFullUserName = value
        End Set
    End Property

    Public Property FullEntityName As String Implements _MANDATE.FullEntityName
        Get
            FullEntityName = m_strFullEntityName
        End Get
        Set(value As String)
            m_strFullEntityName = value
        End Set
    End Property


    Public Property ServiceName As String Implements _MANDATE.ServiceName
        Get
            ServiceName = m_strServiceName
        End Get
        Set(value As String)
            m_strServiceName = value
        End Set
    End Property


    Public Property AdministratingPrivilege As Boolean Implements _MANDATE.AdministratingPrivilege
        Get
            AdministratingPrivilege = m_blnAdministratingPrivilege
        End Get
        Set(value As Boolean)
            m_blnAdministratingPrivilege = value
        End Set
    End Property


    Public Property ValidatingPrivilege As Boolean Implements _MANDATE.ValidatingPrivilege
        Get
            ValidatingPrivilege = m_blnValidatingPrivilege
        End Get
        Set(value As Boolean)
            m_blnValidatingPrivilege = value
        End Set
    End Property

    Public Property InstallPath As String Implements _MANDATE.InstallPath
        Get
            InstallPath = m_strInstallPath
        End Get
        Set(value As String)
            m_strInstallPath = value
        End Set
    End Property


    Public Property Dsn As String Implements _MANDATE.Dsn
        Get
            Dsn = m_strDsn

        End Get
        Set(value As String)
            m_strDsn = value
        End Set
    End Property

    ''' <summary>
    ''' Integer value copied unchanged into all five helpers. No range check is made here, so zero
    ''' or negative values reach the helpers as they are.
    ''' </summary>
    Public Property DbTO As Integer Implements _MANDATE.DbTO
        Get
            DbTO = m_iDbTO

        End Get
        Set(value As Integer)
            m_iDbTO = value
        End Set
    End Property


    ''' <summary>
    ''' String copied into all five helpers. Like the other context values, it is read only when a
    ''' helper is created.
    ''' </summary>
    Public Property DbSessionInstructions As String Implements _MANDATE.DbSessionInstructions
        Get
            DbSessionInstructions = m_strDbSessionInstructions

        End Get
        Set(value As String)
            m_strDbSessionInstructions = value
        End Set
    End Property

End Class
