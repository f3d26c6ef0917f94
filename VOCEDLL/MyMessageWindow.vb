Imports Microsoft.WindowsCE.Forms

Public Class MyMessageWindow

    ''' <summary>
    ''' Synchronous: returns only after the target window has handled the message, so the
    ''' logging thread waits on the host.
    ''' </summary>
    Public Shared Sub SendMessage(ByVal msg As MyMessage)

        Dim cosa As Message
        cosa = Message.Create(msg.hwnd, CType(msg.msg, Int32), CType(msg.wparam, IntPtr), CType(msg.lparam, IntPtr))
        MessageWindow.SendMessage(cosa)
    End Sub

    ''' <summary>
    ''' wparam comes before lparam; LogPerf passes physical memory as wparam and virtual as
    ''' lparam.
    ''' </summary>
    Public Shared Function CreateMessage(ByVal hwnd As IntPtr, ByVal num As Long, ByVal wparam As Long, ByVal lparam As Long) As MyMessage

        Dim cosa As New MyMessage
        cosa.hwnd = hwnd
        cosa.lparam = lparam
        cosa.wparam = wparam
        cosa.msg = num
        Return cosa

    End Function



End Class
