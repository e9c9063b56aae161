/*
 * Embeds a COM interface identified by its GUID, whose method implementations the runtime supplies
 * through interop.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace remoteclient
{
    [TypeIdentifier]
    [Guid("808AA8A9-1F10-47E3-B117-E2EBAE6588EF")]
    [ComImport]
    public interface IXDLOCOM
    {
        /// <summary>
        /// DispId values must match the COM server's dispatch numbers, and the result is marshaled
        /// back as an interface pointer.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IDataLinksGroups GetDLGroups();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Update();
    }
}
