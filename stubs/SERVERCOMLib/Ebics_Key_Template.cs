namespace SERVERCOMLib
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The numbers are those of the server's type library (b0a99a23-df78-11d2-afdf-00001b242323).
    /// </summary>
    public enum Ebics_Key_Template
    {
        EBICS_3_AUT = 3,
        EBICS_3_ENC = 6,
        EBICS_3_SIG = 9,
        EBICS_DE_AUT = 2,
        EBICS_DE_ENC = 5,
        EBICS_DE_SIG = 8,
        EBICS_FR_AUT = 1,
        EBICS_FR_ENC = 4,
        EBICS_FR_SIG = 7,
        NONE = 0
    }
}
