' Wraps a string copied into natively allocated memory so it can be handed to native code as a
' pointer, either Unicode (StringPtr) or ANSI (StringPtrAnsi).
Imports System
Imports System.Runtime.InteropServices

Public Structure StringPtr
    Dim szString As IntPtr
    Public Sub New(ByVal s As String)
        szString = Memory.StringToHLocalUni(s)
    End Sub

    Public Overrides Function ToString() As String
        Return Marshal.PtrToStringUni(szString)
    End Function

    ''' <summary>
    ''' Copies of this structure share one pointer, so call Free once for all of them.
    ''' </summary>
    Public Sub Free()
        Memory.FreeHLocal(szString)
    End Sub
End Structure

Public Structure StringPtrAnsi
    Dim szString As IntPtr
    Public Sub New(ByVal s As String)
        szString = Memory.StringToHLocalansi(s)
    End Sub

    Public Overrides Function ToString() As String
        Return Marshal.PtrToStringAnsi(szString)
    End Function

    ''' <summary>
    ''' Same ownership rule as StringPtr.Free: release once, after native code is done with the
    ''' pointer.
    ''' </summary>
    Public Sub Free()
        Memory.FreeHLocal(szString)
    End Sub
End Structure
