Imports System.Runtime.InteropServices

''' <summary>
''' Native structures read from the database.
''' </summary>
Public Module Declarations

    ''' <summary>
    ''' Signature information of an archived file (ARC_FIC.INFO_COMP), as the signature server writes
    ''' it: a C structure of ANSI strings (sz, application and signer names of 8 characters and their
    ''' terminating zero), one byte (b) and double words (dw; the dates are Julian days).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure Infos_Complement
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)> Public szApp As String
        Public dwReference As UInteger
        Public bNbPtr As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)> Public szPtr1 As String
        Public dwSignDate1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)> Public szPtr2 As String
        Public dwSignDate2 As UInteger
        Public dwRemSigne As UInteger
        Public dwRecSigne As UInteger
        Public dwRemRejet As UInteger
        Public dwRecRejet As UInteger
        Public dwRemRefus As UInteger
        Public dwRecRefus As UInteger
    End Structure

End Module
