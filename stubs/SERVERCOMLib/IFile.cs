/*
 * Declares a COM interface that has no managed bodies, so every call goes to whichever COM object
 * implements this GUID at run time. Strings cross as BSTRs, and numbers and flags cross as plain
 * ints, bools and unsigned values. The action methods hand back VARIANTs typed as object. The
 * members fall into two kinds: property pairs that hold the call's inputs, and action methods that
 * take few or no arguments beyond those properties. Callers therefore fill in the properties
 * before calling an action, and nothing in this declaration checks that they did.
 */
namespace SERVERCOMLib {

/// <summary>
/// Only the GUID ties this declaration to the server's interface, so it must stay exactly as
/// written. With no InterfaceType attribute, ComImport treats the interface as dual: calls go
/// through vtable slots in declaration order. Reordering, removing or inserting members shifts
/// every later slot and sends calls to the wrong server method.
/// </summary>
[System.Runtime.InteropServices.ComImport]
[System.Runtime.InteropServices.Guid("3D6DA723-281D-11D3-AFF5-00001B242323")]
public interface IFile
{
	/// <summary>
	/// A getter and setter pair shares one DispId. The ids skip values (no 4, 11, 16, 19, 20, 28
	/// and others), so the gaps belong to the server's numbering. Renumbering to close them breaks
	/// late-bound calls.
	/// </summary>
	[System.Runtime.InteropServices.DispId(1)]
	string ServiceName
	{
		// InternalCall with no body is how interop declarations look: the runtime routes the call
		// to the COM object, and managed code never implements it.
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(1)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(1)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(2)]
	string EntityName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(2)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(2)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(3)]
	string ClientName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(3)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(3)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(5)]
	string ComputerName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(5)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(5)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(6)]
	string ServerName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(6)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(6)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(7)]
	string Reference
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(7)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(7)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// Plain int is a 32-bit value with no marshalling attribute. Which values are valid is up to
	/// the server.
	/// </summary>
	[System.Runtime.InteropServices.DispId(8)]
	int Protocol
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(8)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(8)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(9)]
	string Alias
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(9)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(9)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// Options has no named constants here, so callers pass raw integers.
	/// </summary>
	[System.Runtime.InteropServices.DispId(10)]
	int Options
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(10)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(10)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(12)]
	int Mode
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(12)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(12)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// Returning UnmanagedType.Struct means the server hands back a VARIANT. It arrives as object,
	/// so callers must check its runtime type (for example boxed int, string or null) before
	/// casting.
	/// </summary>
	[System.Runtime.InteropServices.DispId(13)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object Send();

	/// <summary>
	/// Recv works on the state held in this object's properties, like Send, so set the fields it
	/// needs before calling.
	/// </summary>
	[System.Runtime.InteropServices.DispId(14)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object Recv();

	[System.Runtime.InteropServices.DispId(15)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object Prep();

	/// <summary>
	/// DispId 17 comes after Prep's 15. 16 is unused here, and this slot must stay between Prep and
	/// FileID.
	/// </summary>
	[System.Runtime.InteropServices.DispId(17)]
	int Envelop
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(17)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(17)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(18)]
	int FileID
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(18)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(18)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// TypeTrf is ushort and lcode is uint, matching the server's unsigned types. A negative int
	/// cannot be passed without an explicit cast.
	/// </summary>
	[System.Runtime.InteropServices.DispId(21)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object TransformToFile([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string FileName, ushort TypeTrf, [System.Runtime.InteropServices.In] uint lcode = 0u);

	[System.Runtime.InteropServices.DispId(22)]
	string Dsn
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(22)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(22)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(23)]
	string FileName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(23)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(23)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// NoChkDoublon is an int flag set through the property, not a bool, so callers pass 0 or a
	/// non-zero value.
	/// </summary>
	[System.Runtime.InteropServices.DispId(24)]
	int NoChkDoublon
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(24)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(24)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(25)]
	string OriginEntityName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(25)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(25)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// ReSend, like Send, returns a VARIANT whose meaning callers must inspect.
	/// </summary>
	[System.Runtime.InteropServices.DispId(26)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object ReSend();

	[System.Runtime.InteropServices.DispId(27)]
	int CorrFileID
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(27)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(27)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(29)]
	string LogicalFileName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(29)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(29)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(30)]
	string ApplicationName
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(30)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(30)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(31)]
	string Description
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(31)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(31)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// Parameter defaults ("", true, false, false, 0, false) are baked in at each call site.
	/// Leaving an argument out sends these values, not anything the server chooses. An empty
	/// UserName is sent as an empty BSTR, not null.
	/// </summary>
	[System.Runtime.InteropServices.DispId(32)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object AddToPDS([System.Runtime.InteropServices.In][System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string UserName = "", [System.Runtime.InteropServices.In] bool internalsig = true, [System.Runtime.InteropServices.In] bool prepauto = false, [System.Runtime.InteropServices.In] bool globalrejet = false, [System.Runtime.InteropServices.In] int copywait = 0, [System.Runtime.InteropServices.In] bool deletefile = false);

	/// <summary>
	/// Reference0 to Reference9 take DispIds 39 to 48 in a row, separate from Reference at 7. Keep
	/// this order and numbering for the dual vtable.
	/// </summary>
	[System.Runtime.InteropServices.DispId(39)]
	string Reference0
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(39)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(39)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(40)]
	string Reference1
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(40)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(40)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(41)]
	string Reference2
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(41)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(41)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(42)]
	string Reference3
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(42)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(42)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(43)]
	string Reference4
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(43)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(43)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(44)]
	string Reference5
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(44)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(44)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(45)]
	string Reference6
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(45)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(45)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(46)]
	string Reference7
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(46)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(46)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(47)]
	string Reference8
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(47)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(47)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(48)]
	string Reference9
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(48)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(48)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// These methods return a BSTR that becomes a managed string. Its layout is defined by the
	/// server, and the string can be null.
	/// </summary>
	[System.Runtime.InteropServices.DispId(49)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string GetFilesList();

	[System.Runtime.InteropServices.DispId(50)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string GetFileinfo();

	[System.Runtime.InteropServices.DispId(51)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object DelFile();

	/// <summary>
	/// RequestID is sent as a BSTR. Passing null sends a null BSTR, not an empty one.
	/// </summary>
	[System.Runtime.InteropServices.DispId(52)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string GetJobStatus([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string RequestID);

	[System.Runtime.InteropServices.DispId(53)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
	string GetPDSListStatus([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string RequestID);

	/// <summary>
	/// The result is a VARIANT, so PDF content has to be type-checked before use (for example as a
	/// byte array or a string). fullticket defaults to false at the call site.
	/// </summary>
	[System.Runtime.InteropServices.DispId(54)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object GetPDFTicket([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string RequestID, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string FileName, [System.Runtime.InteropServices.In] bool fullticket = false, [System.Runtime.InteropServices.In] uint lcode = 0u);

	/// <summary>
	/// Same shape as GetPDFTicket but without fullticket. Argument positions differ between the
	/// two, so positional calls cannot simply be swapped.
	/// </summary>
	[System.Runtime.InteropServices.DispId(55)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object GetPDFRemittanceSlip([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string RequestID, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string FileName, [System.Runtime.InteropServices.In] uint lcode = 0u);

	/// <summary>
	/// FullRequestID has only a getter, so the server sets it. There is no setter slot in the
	/// vtable, and adding one would shift every later member.
	/// </summary>
	[System.Runtime.InteropServices.DispId(58)]
	string FullRequestID
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(58)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
	}

	/// <summary>
	/// Same parameters and call-site defaults as AddToPDS. The two must stay separate members,
	/// because each has its own DispId (32 and 60) and its own slot.
	/// </summary>
	[System.Runtime.InteropServices.DispId(60)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object ResetAndAddToPDS([System.Runtime.InteropServices.In] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string UserName = "", [System.Runtime.InteropServices.In] bool internalsig = true, [System.Runtime.InteropServices.In] bool prepauto = false, [System.Runtime.InteropServices.In] bool globalrejet = false, [System.Runtime.InteropServices.In] int copywait = 0, [System.Runtime.InteropServices.In] bool deletefile = false);

	/// <summary>
	/// DispIds jump here to 70, 80, 90 and beyond. These values are the server's own, and the gaps
	/// must not be filled.
	/// </summary>
	[System.Runtime.InteropServices.DispId(70)]
	int ForceTraceMode
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(70)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(70)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(80)]
	string BicCode
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(80)]
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(80)]
		[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	/// <summary>
	/// HstId is a 32-bit signed int. Larger identifiers cannot travel through this property.
	/// </summary>
	[System.Runtime.InteropServices.DispId(90)]
	int HstId
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(90)]
		get;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
		[System.Runtime.InteropServices.DispId(90)]
		[param: System.Runtime.InteropServices.In]
		set;
	}

	[System.Runtime.InteropServices.DispId(91)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object ReRecv();

	/// <summary>
	/// OrderExit and OrderPreExit are raw ints whose meanings are set by the server. Both calls
	/// return a VARIANT like the other actions.
	/// </summary>
	[System.Runtime.InteropServices.DispId(92)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object StartExit([System.Runtime.InteropServices.In] int OrderExit);

	[System.Runtime.InteropServices.DispId(93)]
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
	object StartPreExit([System.Runtime.InteropServices.In] int OrderPreExit);
}

}
