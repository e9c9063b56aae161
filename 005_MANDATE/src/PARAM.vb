' Exposes the ImplPARAM base class to COM under the ProgId MANDATE.PARAMETERS. Write-only
' properties copy context values into the base members, and each method forwards to the Impl
' method of the same name. The methods form groups by suffix (Cycle, OptImp, BaseUrl, Rum, OptPdf,
' SignElect), each with some subset of list, view, create, modify and delete. List methods take
' the page number and page size as strings. Methods taking Object cast it to REQUESTDATA, which
' raises InvalidCastException for any other type.
Imports System.Runtime.InteropServices
''' <summary>
''' The ProgId differs from the class name, so COM clients must create this class as
''' MANDATE.PARAMETERS.
''' </summary>
<Guid("2B6074D8-A6E2-41f6-AC85-421B80D8F4E3"), ClassInterface(ClassInterfaceType.None), ProgId("MANDATE.PARAMETERS")>
Public Class PARAM
    Inherits ImplPARAM
    Implements _PARAM

    ''' <summary>
    ''' MANDATE.PARAMETERS sets every property of this class. There is no FullUserName or
    ''' ValidatingPrivilege property here.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements _PARAM.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property

    Public WriteOnly Property DsnFi As String Implements _PARAM.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property


    Public WriteOnly Property UserName As String Implements _PARAM.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    Public WriteOnly Property DbTO As Integer Implements _PARAM.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions As String Implements _PARAM.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property


    Public WriteOnly Property EntityType As Short Implements _PARAM.EntityType
        Set(value As Short)
            Entity_Type = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _PARAM.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property


    Public WriteOnly Property FullEntityName As String Implements _PARAM.FullEntityName
        Set(value As String)
            FullEntity_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Page values are passed on as strings without parsing, so any conversion or range check is
    ''' left to ImplListCycle.
    ''' </summary>
    Public Function ListCycle(p_strCurrentPage As String, p_strPageSize As String) As String Implements _PARAM.ListCycle
        Return ImplListCycle(p_strCurrentPage, p_strPageSize)
    End Function
    ''' <summary>
    ''' Create operations are Subs and return nothing. A failure can reach the caller only as an
    ''' exception from the base method or through entries written into p_oValues.
    ''' </summary>
    Public Sub CreaCycle(ByRef p_oValues As Object) Implements _PARAM.CreaCycle
        ImplCreaCycle(CType(p_oValues, REQUESTDATA))
    End Sub
    ''' <summary>
    ''' Modify and delete operations return the Boolean from the base method unchanged.
    ''' </summary>
    Public Function ModCycle(ByRef p_oValues As Object) As Boolean Implements _PARAM.ModCycle
        Return ImplModCycle(CType(p_oValues, REQUESTDATA))
    End Function
    Public Function DelCycle(ByRef p_oValues As Object) As Boolean Implements _PARAM.DelCycle
        Return ImplDelCycle(CType(p_oValues, REQUESTDATA))
    End Function

    ''' <summary>
    ''' p_strCmd and the identifier are forwarded together with the values. REQUESTDATA is a
    ''' reference type, so entries the base method writes into p_oValues are visible to the caller.
    ''' </summary>
    Public Function ViewCycle(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String Implements _PARAM.ViewCycle
        Return ImplViewCycle(p_strCmd, p_strIdIcs, CType(p_oValues, REQUESTDATA))
    End Function

    Public Function ListOptImp(p_strCurrentPage As String, p_strPageSize As String) As String Implements _PARAM.ListOptImp
        Return ImplListOptImp(p_strCurrentPage, p_strPageSize)
    End Function

    Public Sub CreaOptImp(ByRef p_oValues As Object) Implements _PARAM.CreaOptImp
        ImplCreaOptImp(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function ModOptImp(ByRef p_oValues As Object) As Boolean Implements _PARAM.ModOptImp
        Return ImplModOptImp(CType(p_oValues, REQUESTDATA))
    End Function

    Public Function DelOptImp(ByRef p_oValues As Object) As Boolean Implements _PARAM.DelOptImp
        Return ImplDelOptImp(CType(p_oValues, REQUESTDATA))
    End Function

    Public Function ViewOptImp(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String Implements _PARAM.ViewOptImp
        Return ImplViewOptImp(p_strCmd, p_strIdIcs, CType(p_oValues, REQUESTDATA))
    End Function
    ''' <summary>
    ''' Takes the mode as a plain string rather than REQUESTDATA, and no check is made on it here.
    ''' </summary>
    Public Sub SaveModRejOptImp(p_strModeRej As String) Implements _PARAM.SaveModRejOptImp
        ImplSaveModRejOptImp(p_strModeRej)
    End Sub

    ''' <summary>
    ''' The BaseUrl group has only list, create and delete; this class has no modify or view method
    ''' for it.
    ''' </summary>
    Public Function LstBaseUrl(p_strCurrentPage As String, p_strPageSize As String) As String Implements _PARAM.LstBaseUrl
        Return ImplLstBaseUrl(p_strCurrentPage, p_strPageSize)
    End Function

    Public Sub CreaBaseUrl(ByRef p_oValues As Object) Implements _PARAM.CreaBaseUrl
        ImplCreaBaseUrl(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function DelBaseUrl(ByRef p_oValues As Object) As Boolean Implements _PARAM.DelBaseUrl
        Return ImplDelBaseUrl(CType(p_oValues, REQUESTDATA))
    End Function
    Public Function ListRum(p_strCurrentPage As String, p_strPageSize As String) As String Implements _PARAM.ListRum
        Return ImplListRum(p_strCurrentPage, p_strPageSize)
    End Function

    ''' <summary>
    ''' Unlike the other view methods, the second argument here is p_strVpName rather than
    ''' p_strIdIcs. The Rum group has no delete method.
    ''' </summary>
    Public Function ViewRum(p_strCmd As String, p_strVpName As String, ByRef p_oValues As Object) As String Implements _PARAM.ViewRum
        Return ImplViewRum(p_strCmd, p_strVpName, CType(p_oValues, REQUESTDATA))
    End Function
    Public Sub CreaRum(ByRef p_oValues As Object) Implements _PARAM.CreaRum
        ImplCreaRum(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function ModRum(ByRef p_oValues As Object) As Boolean Implements _PARAM.ModRum
        Return ImplModRum(CType(p_oValues, REQUESTDATA))
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the base method's string. SaveOptPdf is its only write
    ''' counterpart.
    ''' </summary>
    Public Function ViewOptPdf() As String Implements _PARAM.ViewOptPdf
        Return ImplViewOptPdf()
    End Function

    Public Sub SaveOptPdf(ByRef p_oValues As Object) Implements _PARAM.SaveOptPdf
        ImplSaveOptPdf(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Sub CreaSignElect(ByRef p_oValues As Object) Implements _PARAM.CreaSignElect
        ImplCreaSignElect(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function ModSignElect(ByRef p_oValues As Object) As Boolean Implements _PARAM.ModSignElect
        Return ImplModSignElect(CType(p_oValues, REQUESTDATA))
    End Function

    Public Function ViewSignElect(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String Implements _PARAM.ViewSignElect
        Return ImplViewSignElect(p_strCmd, p_strIdIcs, CType(p_oValues, REQUESTDATA))
    End Function

    Public Function ListSignElect(p_strCurrentPage As String, p_strPageSize As String) As String Implements _PARAM.ListSignElect
        Return ImplListSignElect(p_strCurrentPage, p_strPageSize)
    End Function

    Public Function DelSignElect(ByRef p_oValues As Object) As Boolean Implements _PARAM.DelSignElect
        Return ImplDelSignElect(CType(p_oValues, REQUESTDATA))
    End Function

End Class
