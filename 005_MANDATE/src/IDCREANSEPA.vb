Imports Sage.Eb.Event.Outils
Imports System.Runtime.InteropServices

''' <summary>
''' COM-visible class whose calls forward to ImplIDCREANSEPA. ClassInterfaceType.None exposes only
''' _IDCREANSEPA.
''' </summary>
<GuidAttribute("51A2264A-1935-433e-822D-B2336C9E90E4"), ClassInterfaceAttribute(ClassInterfaceType.None), ProgIdAttribute("MANDATE.IDCREANSEPA")> _
Public Class IDCREANSEPA
    Inherits ImplIDCREANSEPA
    Implements _IDCREANSEPA

    ''' <summary>
    ''' Omitted optional arguments arrive with the interface's defaults.
    ''' </summary>
    Public Function List(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", _
                  Optional ByVal p_strNbRefRmv As String = "NONE", Optional ByVal p_NbRefAll As String = "AUCUN", Optional ByVal p_strWhere As String = "") As String Implements _IDCREANSEPA.List
        ' The six arguments reach ImplList unchanged and in the same order, so the paging values
        ' stay strings at this layer and any parsing of them happens in ImplList.
        Return ImplList(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strWhere)
    End Function

    ''' <summary>
    ''' A p_oValues that is not a REQUESTDATA makes CType throw InvalidCastException; the same holds
    ''' for Create, Modif and Del.
    ''' </summary>
    Public Function View(ByVal p_strCmd As String, ByVal p_strIdIcs As String, ByRef p_oValues As Object) As String Implements _IDCREANSEPA.View
        ' The cast yields a new expression rather than the caller's variable, so even though
        ' p_oValues is ByRef, ImplView cannot reassign the variable the COM caller passed in.
        Return ImplView(p_strCmd, p_strIdIcs, CType(p_oValues, REQUESTDATA))
    End Function

    Public Sub Create(ByRef p_oValues As Object) Implements _IDCREANSEPA.Create
        ' Unlike Modif and Del, Create returns no Boolean, so the caller gets no success flag back
        ' from ImplCreate.
        ImplCreate(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function Modif(ByRef p_oValues As Object) As Boolean Implements _IDCREANSEPA.Modif
        ' The Boolean result is ImplModif's own, returned without any change at this layer.
        Return ImplModif(CType(p_oValues, REQUESTDATA))
    End Function

    Public Function Import(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String) As Boolean Implements _IDCREANSEPA.Import
        ' The three counters are the caller's own ByRef variables, so any values ImplImport writes
        ' to them reach the COM caller; the two report paths and the XML path pass through as
        ' given.
        Return ImplImport(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile)
    End Function
    Public Function Del(ByRef p_oValues As Object) As Boolean Implements _IDCREANSEPA.Del
        ' The same cast rule as in View applies, so ImplDel cannot reassign the caller's p_oValues
        ' variable.
        Return ImplDel(CType(p_oValues, REQUESTDATA))
    End Function

    ''' <summary>
    ''' No command is prepared here; ImplGetIcsLogo receives Nothing.
    ''' </summary>
    Public Function GetIcsLogo(ByVal p_strIdIcs As String) As String Implements _IDCREANSEPA.GetIcsLogo
        Dim l_oCmd As ADODB.Command = Nothing
        ' l_oCmd is not read after the call, so the caller never sees anything ImplGetIcsLogo
        ' stores in it.
        Return ImplGetIcsLogo(p_strIdIcs, l_oCmd)
    End Function

    Public WriteOnly Property EntityName() As String Implements _IDCREANSEPA.EntityName
        Set(ByVal Value As String)
            ' The setter stores the value in an inherited field that the Impl methods can read;
            ' the COM interface gives no way to read any of these properties back.
            Entity_Name = Value
        End Set
    End Property

    Public WriteOnly Property FullEntityName() As String Implements _IDCREANSEPA.FullEntityName
        Set(ByVal Value As String)
            ' The value is stored as given, with no check against EntityName.
            FullEntity_Name = Value
        End Set
    End Property

    Public WriteOnly Property UserName() As String Implements _IDCREANSEPA.UserName
        Set(ByVal Value As String)
            ' The value is stored unchanged, and an empty or null string is not rejected.
            User_Name = Value
        End Set
    End Property

    Public WriteOnly Property DsnFi() As String Implements _IDCREANSEPA.DsnFi
        Set(ByVal Value As String)
            ' The DSN text is kept as passed; nothing here opens or tests a connection.
            Dsn_Fi = Value
        End Set
    End Property

    Public WriteOnly Property FullUserName() As String Implements _IDCREANSEPA.FullUserName
        Set(ByVal Value As String)
            ' The value is stored with no trimming or validation.
            FullUser_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Seconds. Db_To also derives TIMEOUT in milliseconds, so 30 gives 30000.
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _IDCREANSEPA.DbTO
        Set(ByVal Value As Integer)
            ' The value is not range-checked here, so zero or a negative value passes straight to
            ' Db_To.
            Db_To = Value
        End Set
    End Property
    WriteOnly Property DbSessionInstructions() As String Implements _IDCREANSEPA.DbSessionInstructions
        Set(ByVal Value As String)
            ' The instruction text is stored as one string and is not parsed here.
            DbSession_Instructions = Value
        End Set
    End Property
    WriteOnly Property ValidatingPrivilege() As Boolean Implements _IDCREANSEPA.ValidatingPrivilege
        Set(ByVal Value As Boolean)
            ' The flag is stored as passed, and nothing at this layer checks it before calls are
            ' forwarded.
            Validating_Privilege = Value
        End Set
    End Property
    WriteOnly Property DsnFiType() As Short Implements _IDCREANSEPA.DsnFiType
        Set(ByVal Value As Short)
            ' Any Short value is accepted; only the base class gives it meaning.
            Dsn_FiType = Value
        End Set
    End Property
    ''' <summary>
    ''' A value of 2 marks an entity whose attached entities are included in user lists.
    ''' </summary>
    WriteOnly Property EntityType() As Short Implements _IDCREANSEPA.EntityType
        Set(ByVal Value As Short)
            ' No check limits the value to 2 or to any other code before it is stored.
            Entity_Type = Value
        End Set
    End Property

End Class
