' Declares seven COM dispatch interfaces through which script or other late-bound callers reach a
' component's operations, each tied to a fixed GUID and with every member pinned to an explicit
' DispId. Most interfaces follow one pattern: operation methods numbered from 1, then context
' properties numbered from 100 that the caller assigns (entity, user, data source, timeout,
' session instructions, entity type). Paged listings take the current page and page size as
' strings and return a string, and record edits pass values in a ByRef Object. Extra results such
' as counts, sizes and file names come back through ByRef arguments, because a dispatch call
' returns only one value.
Imports System
Imports Microsoft.VisualBasic
Imports System.web
Imports ADODB
Imports System.Runtime.InteropServices
Imports sage.eb.Installation
Imports Sage.eb.common
Imports Sage.eb.common.Path
Imports Sage.eb.common.Upload
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>
''' Because the interface is IDispatch-only, callers bind to members by DispId. Changing this GUID
''' or any DispId stops already-built clients from finding the member. The five parameterless
''' functions return Object, so the caller gets a dispatch object to call into by name.
''' </summary>
<Guid("2819DAE1-4874-44a8-93AC-C7C8106D1758"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _MANDATE

    <DispId(1)> Function ICS() As Object
    <DispId(2)> Function MDT() As Object
    <DispId(3)> Function THIRDPARTY() As Object
    <DispId(4)> Function PARAMETERS() As Object
    <DispId(5)> Function USR() As Object

    ''' <summary>
    ''' Unlike the other interfaces, these properties have both getters and setters. No member
    ''' carries DispId 111, so a new member can take any number not already used here.
    ''' </summary>
    <DispId(100)> Property EntityName() As String
    <DispId(101)> Property UserName() As String
    <DispId(102)> Property FunctionName() As String
    <DispId(103)> Property DsnFi() As String
    <DispId(104)> Property DsnFiType() As Short
    <DispId(105)> Property FullUserName() As String
    <DispId(106)> Property ServiceName() As String
    <DispId(107)> Property AdministratingPrivilege() As Boolean
    <DispId(108)> Property InstallPath() As String
    <DispId(109)> Property Dsn() As String
    <DispId(110)> Property DbTO() As Integer
    <DispId(112)> Property FullEntityName() As String
    <DispId(113)> Property DbSessionInstructions() As String
    <DispId(114)> Property ValidatingPrivilege() As Boolean
    <DispId(115)> Property EntityType() As Short

End Interface

''' <summary>
''' Operations on individual records, with bulk forms, history, import, PDF output and signing,
''' behind the same DispId scheme.
''' </summary>
<Guid("09887A0C-C234-4c6a-ADDB-6243FEC96813"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _MDTE

    ''' <summary>
    ''' A late-bound caller may leave out the trailing Optional arguments, and the defaults shown
    ''' then apply. For example, a call with only page "1" and size "20" gets filter id 0 and an
    ''' empty where string.
    ''' </summary>
    <DispId(1)> Function List(p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "NONE", Optional p_NbRefAll As String = "AUCUN", Optional p_strWhere As String = "", Optional p_iFilterId As Integer = 0) As String
    <DispId(2)> Function View(p_strCmd As String, p_strIdMandat As String, ByRef p_oValues As Object) As String
    <DispId(3)> Sub Create(ByRef p_oValues As Object)
    <DispId(4)> Function Modif(ByRef p_oValues As Object) As Boolean
    ''' <summary>
    ''' The Boolean result and the count are separate channels. The Long is Optional ByRef, so a
    ''' caller that omits it never sees the value written to it.
    ''' </summary>
    <DispId(5)> Function DelMasse(ByRef p_oValues As Object, Optional ByRef p_lngRecAffected As Long = 0) As Boolean
    <DispId(6)> Function ChgStatus(ByRef p_oValues As Object, p_iStatus As Integer, Optional ByRef p_lngRecAffected As Long = 0) As Boolean
    <DispId(7)> Function Hst(p_strIdMandat As String, p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "NONE", Optional p_NbRefAll As String = "AUCUN") As String
    ''' <summary>
    ''' Besides the two report file paths and the XML file path, three Integer counts are written
    ''' back through ByRef.
    ''' </summary>
    <DispId(8)> Function Import(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean
    ''' <summary>
    ''' p_blnGoAsyncMode is ByRef, so the implementation can set it for the caller to read.
    ''' p_blnAsyncMode is ByVal and is input only. Don't swap them.
    ''' </summary>
    <DispId(9)> Function MdfMasse(ByRef p_objValues As Object, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbMandatMdf As Long, p_blnAsyncMode As Boolean) As String
    <DispId(10)> Sub Supp(p_strIdMandat As String)
    <DispId(11)> Function LstSelectMenu(p_strCurrentPage As String, p_strPageSize As String, p_strTypeMenu As String, p_strOpenerFormName As String, p_strWord As String, ByRef p_oValues As Object) As String
    ''' <summary>
    ''' The Byte() result crosses the dispatch boundary as an array of bytes. Its size and name are
    ''' returned separately through ByRef.
    ''' </summary>
    <DispId(12)> Function EditPdf(p_strIdMandat As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte()
    <DispId(13)> Function EditPdfHst(p_strIdMandatHst As String, ByRef p_iSize As Integer, ByRef p_strPdfName As String) As Byte()
    <DispId(14)> Function InsertPdfBatch(ByRef p_strWarning As String) As Integer
    <DispId(15)> Sub InsertPdfSign(ByRef p_oValues As Object)
    <DispId(16)> Sub TraceRelance(p_strIdMandat As String)

    ''' <summary>
    ''' Has the same asynchronous flag pair as MdfMasse, but returns only a string and no count.
    ''' </summary>
    <DispId(17)> Function BasCoreToB2B(ByRef p_objValues As Object, ByRef p_blnGoAsyncMode As Boolean, p_blnAsyncMode As Boolean) As String
    <DispId(18)> Function ImportSign(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean
    <DispId(19)> Function ListTrnSus(p_strCurrentPage As String, p_strPageSize As String, p_strIdMdte As String) As String
    <DispId(20)> Function Migrate(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean
    <DispId(21)> Function Sign(ByRef p_oValues As Object) As String
    <DispId(22)> Function GetSignPdfBatch(ByRef p_strWarning As String) As Integer

    ''' <summary>
    ''' Only setters are exposed here, so a caller cannot read these values back. The numbering is
    ''' independent of _MANDATE's: UserName is 101 there and 102 here, so each interface's own
    ''' DispIds must be used.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property FullEntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property FullUserName() As String
    <DispId(105)> WriteOnly Property DbTO() As Integer
    <DispId(106)> WriteOnly Property DbSessionInstructions() As String
    <DispId(107)> WriteOnly Property ValidatingPrivilege() As Boolean
    <DispId(108)> WriteOnly Property GenRpt() As Boolean
    <DispId(109)> WriteOnly Property DsnFiType() As Short
    <DispId(110)> WriteOnly Property EntityType() As Short
    <DispId(111)> WriteOnly Property InstallPath() As String
    <DispId(112)> WriteOnly Property GenPdfMode() As Integer

End Interface

''' <summary>
''' Only two operations and six write-only context properties. DsnFiType, FullEntityName and the
''' privilege flags are not part of this interface.
''' </summary>
<Guid("7D8DC971-EFD5-4025-9FE5-ADE3ED2D9BD3"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _BENEF

    ''' <summary>
    ''' Follows the listing pattern (page, size, then a ByRef Object of values) and returns a
    ''' string.
    ''' </summary>
    <DispId(1)> Function LstUsrCreaModBenef(p_strCurrentPage As String, p_strPageSize As String, ByRef p_oValues As Object) As String
    <DispId(2)> Sub SetUsrCreaModBenef(ByRef p_oValues As Object)

    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property DsnFi() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DbTO() As Integer
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> WriteOnly Property EntityType() As Short

End Interface

''' <summary>
''' Mirrors _MDTE's list, view, create, modify and import shapes. Its List has no filter-id
''' argument, and Del returns only a Boolean with no affected-record count.
''' </summary>
<Guid("B52DEC27-F83A-4fc6-B271-DEBBC50501BB"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _IDCREANSEPA

    <DispId(1)> Function List(p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "NONE", Optional p_NbRefAll As String = "AUCUN", Optional p_strWhere As String = "") As String
    <DispId(2)> Function View(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String
    <DispId(3)> Sub Create(ByRef p_oValues As Object)
    <DispId(4)> Function Modif(ByRef p_oValues As Object) As Boolean
    <DispId(5)> Function Del(ByRef p_oValues As Object) As Boolean
    <DispId(6)> Function Import(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean
    ''' <summary>
    ''' Takes an identifier string and returns a string.
    ''' </summary>
    <DispId(7)> Function GetIcsLogo(p_strIdIcs As String) As String

    ''' <summary>
    ''' Same property names as _MDTE, minus GenRpt, InstallPath and GenPdfMode. DsnFiType is 108
    ''' here but 109 in _MDTE.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property FullEntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property FullUserName() As String
    <DispId(105)> WriteOnly Property DbTO() As Integer
    <DispId(106)> WriteOnly Property DbSessionInstructions() As String
    <DispId(107)> WriteOnly Property ValidatingPrivilege() As Boolean
    <DispId(108)> WriteOnly Property DsnFiType() As Short
    <DispId(109)> WriteOnly Property EntityType() As Short

End Interface

''' <summary>
''' A key/value store exposed to dispatch callers. Keys and values are Object, so any variant type
''' can be passed. No member carries DispId 2.
''' </summary>
<Guid("443175B7-B889-4452-B0A8-8C03CBA8E9F6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _REQUESTDATA

    <DispId(1)> Sub Add(p_Key As Object, p_Value As Object)
    ''' <summary>
    ''' Read-only, so callers can only enumerate keys, not replace the collection. Entries are added
    ''' only through Add.
    ''' </summary>
    <DispId(3)> ReadOnly Property Keys As Object
    ''' <summary>
    ''' Lets a caller test for a key before relying on it.
    ''' </summary>
    <DispId(4)> Function ContainsKey(p_Key As Object) As Boolean

End Interface

''' <summary>
''' A read-only style interface: two listings and an import, with no create, modify or delete
''' members.
''' </summary>
<Guid("BEF7C21C-27FA-4b7f-BDFA-90A0AFE495A3"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _UTIL

    ''' <summary>
    ''' Unlike _MDTE.List, it takes no reference-selection arguments, only the where string and a
    ''' filter id that default to empty and 0.
    ''' </summary>
    <DispId(1)> Function List(p_strCurrentPage As String, p_strPageSize As String, Optional p_strWhere As String = "", Optional p_iFilterId As Integer = 0) As String
    ''' <summary>
    ''' Takes paging arguments together with a record identifier, so it returns a paged result
    ''' rather than a single view.
    ''' </summary>
    <DispId(2)> Function View(p_strCurrentPage As String, p_strPageSize As String, p_strIdMandat As String) As String
    <DispId(3)> Function Import(p_strRptRejectFile As String, p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String) As Boolean

    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property FullEntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property FullUserName() As String
    <DispId(105)> WriteOnly Property DbTO() As Integer
    <DispId(106)> WriteOnly Property DbSessionInstructions() As String
    <DispId(107)> WriteOnly Property DsnFiType() As Short
    <DispId(108)> WriteOnly Property EntityType() As Short

End Interface

''' <summary>
''' Settings are grouped in blocks, each with its own list, create, modify, delete and view members.
''' The DispIds run in block order.
''' </summary>
<Guid("1D20C079-6566-4119-A5C7-F8FB3C7ECA65"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _PARAM

    <DispId(1)> Function ListCycle(p_strCurrentPage As String, p_strPageSize As String) As String
    <DispId(2)> Sub CreaCycle(ByRef p_oValues As Object)
    <DispId(3)> Function ModCycle(ByRef p_oValues As Object) As Boolean
    <DispId(4)> Function DelCycle(ByRef p_oValues As Object) As Boolean
    <DispId(5)> Function ViewCycle(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String

    <DispId(6)> Function ListOptImp(p_strCurrentPage As String, p_strPageSize As String) As String
    <DispId(7)> Sub CreaOptImp(ByRef p_oValues As Object)
    <DispId(8)> Function ModOptImp(ByRef p_oValues As Object) As Boolean
    <DispId(9)> Function DelOptImp(ByRef p_oValues As Object) As Boolean
    <DispId(10)> Function ViewOptImp(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String
    ''' <summary>
    ''' Takes a single string argument and returns nothing.
    ''' </summary>
    <DispId(11)> Sub SaveModRejOptImp(p_strModeRej As String)
    ''' <summary>
    ''' The base-URL block has list, create and delete members but no modify or view.
    ''' </summary>
    <DispId(12)> Function LstBaseUrl(p_strCurrentPage As String, p_strPageSize As String) As String
    <DispId(13)> Sub CreaBaseUrl(ByRef p_oValues As Object)
    <DispId(14)> Function DelBaseUrl(ByRef p_oValues As Object) As Boolean

    ''' <summary>
    ''' No member carries DispId 18, so the numbering jumps from ModRum at 17 to ViewRum at 19.
    ''' </summary>
    <DispId(15)> Function ListRum(p_strCurrentPage As String, p_strPageSize As String) As String
    <DispId(16)> Sub CreaRum(ByRef p_oValues As Object)
    <DispId(17)> Function ModRum(ByRef p_oValues As Object) As Boolean
    ''' <summary>
    ''' The key argument is a name string here, whereas the other view methods in this interface
    ''' take an ICS identifier.
    ''' </summary>
    <DispId(19)> Function ViewRum(p_strCmd As String, p_strVpName As String, ByRef p_oValues As Object) As String
    ''' <summary>
    ''' ViewOptPdf takes no arguments and returns a string. SaveOptPdf writes its settings from a
    ''' ByRef Object.
    ''' </summary>
    <DispId(20)> Function ViewOptPdf() As String
    <DispId(21)> Sub SaveOptPdf(ByRef p_oValues As Object)

    ''' <summary>
    ''' Same five-member block shape as the cycle block: list, create, modify, delete and view.
    ''' </summary>
    <DispId(22)> Function ListSignElect(p_strCurrentPage As String, p_strPageSize As String) As String
    <DispId(23)> Sub CreaSignElect(ByRef p_oValues As Object)
    <DispId(24)> Function ModSignElect(ByRef p_oValues As Object) As Boolean
    <DispId(25)> Function DelSignElect(ByRef p_oValues As Object) As Boolean
    <DispId(26)> Function ViewSignElect(p_strCmd As String, p_strIdIcs As String, ByRef p_oValues As Object) As String

    ''' <summary>
    ''' The property order here differs from _MDTE: DsnFi is 101 here but 103 there, and
    ''' FullEntityName comes last at 107.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property DsnFi() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DbTO() As Integer
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> WriteOnly Property EntityType() As Short
    <DispId(106)> WriteOnly Property DsnFiType() As Short
    <DispId(107)> WriteOnly Property FullEntityName() As String

End Interface
