/*
 * Declares a fixed 64-byte value type whose contents stay uninterpreted.
 */
using System.Runtime.InteropServices;

namespace System.Security.Cryptography.Xml
{
    [StructLayout(LayoutKind.Sequential, Size = 64)]
    struct _TP_CALLBACK_ENVIRON_V1
    {
        /// <summary>
        /// Only eight bytes are named; StructLayout's Size pads the rest.
        /// </summary>
        long opaque;
    }
}
