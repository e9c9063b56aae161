' Exposes the ImplUTIL base class to COM. Write-only properties store context values into base
' members, and List, View and Import forward their arguments unchanged to the matching Impl
' method.
Imports System.Runtime.InteropServices
<Guid("557242BA-E0C8-48b9-B9BF-49B0798C7292"), ClassInterface(ClassInterfaceType.None), ProgId("MANDATE.UTIL")>
Public Class UTIL
    Inherits ImplUTIL
    Implements _UTIL

    ''' <summary>
    ''' MANDATE.USR sets all nine properties here right after creating the object.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements _UTIL.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property FullEntityName As String Implements _UTIL.FullEntityName
        Set(value As String)
            FullEntity_Name = value
        End Set
    End Property

    Public WriteOnly Property UserName As String Implements _UTIL.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    Public WriteOnly Property DsnFi As String Implements _UTIL.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property FullUserName As String Implements _UTIL.FullUserName
        Set(value As String)
            FullUser_Name = value
        End Set
    End Property

    Public WriteOnly Property DbTO As Integer Implements _UTIL.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions As String Implements _UTIL.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _UTIL.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

    Public WriteOnly Property EntityType As Short Implements _UTIL.EntityType
        Set(value As Short)
            Entity_Type = value
        End Set
    End Property

    ''' <summary>
    ''' The optional filter arguments default to an empty string and 0 and are passed on as they
    ''' are. The page values stay strings.
    ''' </summary>
    Public Function List(p_strCurrentPage As String, p_strPageSize As String, Optional p_strWhere As String = "", Optional p_iFilterId As Integer = 0) As String Implements _UTIL.List
        Return ImplList(p_strCurrentPage, p_strPageSize, p_strWhere, p_iFilterId)
    End Function

    ''' <summary>
    ''' Unlike MDTE.View, this takes page values plus an identifier and no REQUESTDATA, so it has no
    ''' values to return through a by-reference argument.
    ''' </summary>
    Public Function View(p_strCurrentPage As String, p_strPageSize As String, p_strIdMandat As String) As String Implements _UTIL.View
        Return ImplView(p_strCurrentPage, p_strPageSize, p_strIdMandat)
    End Function

    Public Function Import(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean Implements _UTIL.Import
        ' Assigning to the function name sets the return value just as Return would. The three
        ' counters are ByRef and passed straight through. Unlike MDTE.Import, no mode flag is
        ' passed.
        Import = ImplImport(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile)
    End Function


End Class
