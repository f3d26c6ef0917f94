' Stand-in for Microsoft.WindowsCE.Forms.Message of the device's forms library: a window message.
Public Structure Message
    Public HWnd As IntPtr
    Public Msg As Integer
    Public WParam As IntPtr
    Public LParam As IntPtr

    Public Shared Function Create(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Message
        Dim m As Message
        m.HWnd = hWnd
        m.Msg = msg
        m.WParam = wparam
        m.LParam = lparam
        Return m
    End Function
End Structure
