/*
 * Declares an export-format enumeration valued 0 to 7, embedded for COM interop and matched to its
 * type library by TypeIdentifier.
 */
using System.Runtime.InteropServices;

namespace SERVEROBRLib
{
    [TypeIdentifier("a6518cc3-1501-11d4-9794-00500449fbca", "SERVEROBRLib.Exportation_Format")]
    public enum Exportation_Format
    {
        CON = 0,
        TXT = 1,
        CSV = 2,
        HTML = 3,
        IHTML = 4,
        XML = 5,
        JSN = 6,
        ELKB = 7
    }
}
