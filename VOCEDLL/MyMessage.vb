''' <summary>
''' Plain holder for a window message's number, two parameters and target handle.
''' </summary>
Public Class MyMessage

    Public msg As Long

    Public lparam As Long

    Public wparam As Long


    Public hwnd As IntPtr


End Class
