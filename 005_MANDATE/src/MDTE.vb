' Wraps the ImplMDTE base class for COM. Write-only properties store context values into the base
' class's members, and every public method forwards its arguments to a matching Impl method and
' returns its result. Arguments typed Object are converted to REQUESTDATA with CType before the
' call, so a caller must pass a REQUESTDATA instance or Nothing; any other type raises
' InvalidCastException. MANDATE.MDT sets the context properties right after creating the object,
' before handing it out.
Imports System.Runtime.InteropServices
''' <summary>
''' The ProgId MANDATE.MDTE lets COM clients create the class directly. In that case no context
''' property is filled until the client sets it.
''' </summary>
<Guid("7B1B249B-5780-40c3-B88B-36ADB14474E3"), ClassInterface(ClassInterfaceType.None), ProgId("MANDATE.MDTE")>
Public Class MDTE
    Inherits ImplMDTE
    Implements _MDTE

    ''' <summary>
    ''' Write-only: the value goes into the inherited Entity_Name member and cannot be read back
    ''' through this class.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements _MDTE.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property FullEntityName As String Implements _MDTE.FullEntityName
        Set(value As String)
            FullEntity_Name = value
        End Set
    End Property

    Public WriteOnly Property UserName As String Implements _MDTE.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    Public WriteOnly Property DsnFi As String Implements _MDTE.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property FullUserName As String Implements _MDTE.FullUserName
        Set(value As String)
            FullUser_Name = value
        End Set
    End Property

    Public WriteOnly Property DbTO As Integer Implements _MDTE.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions As String Implements _MDTE.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property

    Public WriteOnly Property ValidatingPrivilege As Boolean Implements _MDTE.ValidatingPrivilege
        Set(value As Boolean)
            Validating_Privilege = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _MDTE.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

    ''' <summary>
    ''' MANDATE.MDT does not set GenRpt or GenPdfMode. They change the base state only when a caller
    ''' assigns them.
    ''' </summary>
    Public WriteOnly Property GenRpt As Boolean Implements _MDTE.GenRpt
        Set(value As Boolean)
            Gen_Rpt = value
        End Set
    End Property


    Public WriteOnly Property EntityType As Short Implements _MDTE.EntityType
        Set(value As Short)
            Entity_Type = value
        End Set
    End Property

    Public WriteOnly Property InstallPath As String Implements _MDTE.InstallPath
        Set(value As String)
            Install_Path = value
        End Set
    End Property

    Public WriteOnly Property GenPdfMode As Integer Implements _MDTE.GenPdfMode
        Set(value As Integer)
            GenPdf_Mode = value
        End Set
    End Property
    ''' <summary>
    ''' Paging values arrive as strings. Optional arguments left out are passed on with the
    ''' interface's defaults ("", "NONE", "AUCUN", "", 0).
    ''' </summary>
    Public Function List(p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "NONE", Optional p_NbRefAll As String = "AUCUN", Optional p_strWhere As String = "", Optional p_iFilterId As Integer = 0) As String Implements _MDTE.List
        Return ImplList(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strWhere, p_iFilterId)
    End Function
    Public Function Hst(p_strIdMandat As String, p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "NONE", Optional p_NbRefAll As String = "AUCUN") As String Implements _MDTE.Hst
        Return ImplHst(p_strIdMandat, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function
    ''' <summary>
    ''' REQUESTDATA is a reference type, and the cast does not copy the table. Any entries the base
    ''' method adds or changes in p_oValues are therefore visible to the caller after return.
    ''' </summary>
    Public Function View(p_strCmd As String, p_strIdMandat As String, ByRef p_oValues As Object) As String Implements _MDTE.View
        Return ImplView(p_strCmd, p_strIdMandat, CType(p_oValues, REQUESTDATA))
    End Function
    ''' <summary>
    ''' Always calls ImplCreate with True and Nothing for its extra parameters. Other values are
    ''' available only to code that calls ImplCreate directly.
    ''' </summary>
    Public Sub Create(ByRef p_oValues As Object) Implements _MDTE.Create
        ImplCreate(CType(p_oValues, REQUESTDATA), True, Nothing)
    End Sub
    Public Function Modif(ByRef p_oValues As Object) As Boolean Implements _MDTE.Modif
        Return ImplModif(CType(p_oValues, REQUESTDATA))
    End Function

    ''' <summary>
    ''' p_lngRecAffected is handed on to ImplDelMasse and defaults to 0 when omitted. The caller's
    ''' variable receives a count only if the base method assigns that parameter by reference.
    ''' </summary>
    Public Function DelMasse(ByRef p_oValues As Object, Optional ByRef p_lngRecAffected As Long = 0) As Boolean Implements _MDTE.DelMasse
        Return ImplDelMasse(CType(p_oValues, REQUESTDATA), p_lngRecAffected)
    End Function

    ''' <summary>
    ''' p_iStatus is passed by value and forwarded unchanged. The record count follows the same rule
    ''' as in DelMasse.
    ''' </summary>
    Public Function ChgStatus(ByRef p_oValues As Object, ByVal p_iStatus As Integer, Optional ByRef p_lngRecAffected As Long = 0) As Boolean Implements _MDTE.ChgStatus
        Return ImplChgStatus(CType(p_oValues, REQUESTDATA), p_iStatus, p_lngRecAffected)
    End Function

    ''' <summary>
    ''' Import and Migrate both call ImplImport with the same six arguments and differ only in the
    ''' final flag: False here, True in Migrate. The three ByRef counters are the caller's own
    ''' variables, passed through for the base method to fill.
    ''' </summary>
    Public Function Import(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean Implements _MDTE.Import
        Return ImplImport(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, False)
    End Function

    ''' <summary>
    ''' Two separate flags reach ImplMdfMasse: p_blnAsyncMode by value and p_blnGoAsyncMode by
    ''' reference. Passing the latter by reference lets the base method report back through it,
    ''' along with p_lngNbMandatMdf.
    ''' </summary>
    Public Function MdfMasse(ByRef p_objValues As Object, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbMandatMdf As Long, p_blnAsyncMode As Boolean) As String Implements _MDTE.MdfMasse
        Return ImplMdfMasse(CType(p_objValues, REQUESTDATA), p_blnGoAsyncMode, p_lngNbMandatMdf, p_blnAsyncMode)
    End Function

    Public Sub Supp(p_strIdMandat As String) Implements _MDTE.Supp
        ImplSupp(p_strIdMandat)
    End Sub
    Public Function LstSelectMenu(p_strCurrentPage As String, p_strPageSize As String, p_strTypeMenu As String, p_strOpenerFormName As String, p_strWord As String, ByRef p_oValues As Object) As String Implements _MDTE.LstSelectMenu
        Return ImplLstSelectMenu(p_strCurrentPage, p_strPageSize, p_strTypeMenu, p_strOpenerFormName, p_strWord, CType(p_oValues, REQUESTDATA))
    End Function
    ''' <summary>
    ''' Returns the document as a byte array. p_iSize and p_strPdfName are passed by reference, so
    ''' the base method can hand back a size and a file name alongside it.
    ''' </summary>
    Public Function EditPdf(p_strIdMandat As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte() Implements _MDTE.EditPdf
        Return ImplEditPdf(p_strIdMandat, p_iSize, p_strPdfName)
    End Function

    Public Function EditPdfHst(p_strIdMandatHst As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte() Implements _MDTE.EditPdfHst
        Return ImplEditPdfHst(p_strIdMandatHst, p_iSize, p_strPdfName)
    End Function
    ''' <summary>
    ''' Returns the Integer from the base method, and passes p_strWarning by reference for any
    ''' message it writes.
    ''' </summary>
    Public Function InsertPdfBatch(ByRef p_strWarning As String) As Integer Implements _MDTE.InsertPdfBatch
        Return ImplInsertPdfBatch(p_strWarning)
    End Function

    Public Sub InsertPdfSign(ByRef p_oValues As Object) Implements _MDTE.InsertPdfSign
        ImplInsertPdfSign(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Sub TraceRelance(p_strIdMandat As String) Implements _MDTE.TraceRelance
        ImplTraceRelance(p_strIdMandat)
    End Sub

    ''' <summary>
    ''' Takes the same pair of async flags as MdfMasse, but has no count parameter.
    ''' </summary>
    Public Function BasCoreToB2B(ByRef p_objValues As Object, ByRef p_blnGoAsyncMode As Boolean, p_blnAsyncMode As Boolean) As String Implements _MDTE.BasCoreToB2B
        Return ImplBasCoreToB2B(CType(p_objValues, REQUESTDATA), p_blnGoAsyncMode, p_blnAsyncMode)
    End Function

    ''' <summary>
    ''' Unlike Import, takes no success counter and passes no mode flag. Only the modified and
    ''' rejected counts are passed through.
    ''' </summary>
    Public Function ImportSign(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean Implements _MDTE.ImportSign
        Return ImplImportSign(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfMod, p_iNbOfRej, p_strXmlFile)
    End Function

    Public Function ListTrnSus(p_strCurrentPage As String, p_strPageSize As String, p_strIdMdte As String) As String Implements _MDTE.ListTrnSus
        Return ImplListTrnSus(p_strCurrentPage, p_strPageSize, p_strIdMdte)
    End Function

    Public Function Migrate(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean Implements _MDTE.Migrate
        Return ImplImport(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, True)
    End Function

    Public Function Sign(ByRef p_oValues As Object) As String Implements _MDTE.Sign
        Return ImplSign(CType(p_oValues, REQUESTDATA))
    End Function
    Public Function GetSignPdfBatch(ByRef p_strWarning As String) As Integer Implements _MDTE.GetSignPdfBatch
        Return ImplGetSignPdfBatch(p_strWarning)
    End Function
End Class
