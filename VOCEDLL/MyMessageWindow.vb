' Builds MyMessage values and sends them synchronously through MessageWindow.SendMessage,
' narrowing the Long fields back to the Int32 and IntPtr types that Message.Create takes.
Imports Microsoft.WindowsCE.Forms

Public Class MyMessageWindow

    Public Shared Sub SendMessage(ByVal msg As MyMessage)

        Dim messaggio As Message
        ' A msg outside the Int32 range makes CType throw an OverflowException before anything is
        ' sent.
        messaggio = Message.Create(msg.hwnd, CType(msg.msg, Int32), CType(msg.wparam, IntPtr), CType(msg.lparam, IntPtr))
        MessageWindow.SendMessage(messaggio)
    End Sub

    Public Shared Function CreateMessage(ByVal hwnd As IntPtr, ByVal num As Long, ByVal wparam As Long, ByVal lparam As Long) As MyMessage

        Dim messaggio As New MyMessage
        messaggio.hwnd = hwnd
        messaggio.lparam = lparam
        messaggio.wparam = wparam
        messaggio.msg = num
        Return messaggio

    End Function



End Class
