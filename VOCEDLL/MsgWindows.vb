' MsgWindow subclasses the Compact Framework MessageWindow and passes each incoming message to the
' MsgEngine that created it before default handling. MsgEngine builds that window in its
' constructor and exposes its handle through hwnd, so other code can address messages to it.
' Messages above WM_CUSTOMMSG are copied into a MyMessage and raised through getMessage.
Imports Microsoft.WindowsCE.Forms
Imports System.ComponentModel
Public Class MsgWindow
     Inherits MessageWindow

     Public Const WM_CUSTOMMSG As Integer = &H400

     Dim msgform As MsgEngine
    
     Public Sub New(ByVal msgpar As MsgEngine)
          Me.msgform = msgpar
     End Sub
     
     Protected Overrides Sub WndProc(ByRef msg As Message)
          ' When myraiseevnt reports True, the message is treated as consumed and the base window
          ' procedure is skipped.
          If msgform.myraiseevnt(msg) Then Exit Sub
          MyBase.WndProc(msg)
     End Sub
     
End Class

Public Class MsgEngine
     'Riferimento allla finestra
     Dim MyWindow As MsgWindow
     
    'Descdrtittore 
    Public Event getMessage(ByVal messagge As MyMessage)
    

    Public Sub New()
        MyWindow = New MsgWindow(Me)
    End Sub
     
     Public ReadOnly Property hwnd() As IntPtr
          Get
               Return MyWindow.Hwnd()
          End Get
     End Property
    

    Public Function myraiseevnt(ByVal msg As Message) As Boolean
        ' The test is strictly greater than, so &H400 itself is not raised, while &H401 and above
        ' are.
        If msg.Msg > MsgWindow.WM_CUSTOMMSG Then

            Dim MyMsg As New MyMessage
            MyMsg.hwnd = msg.HWnd
            MyMsg.lparam = CType(msg.LParam, Int64)
            MyMsg.wparam = CType(msg.WParam, Int64)
            MyMsg.msg = msg.Msg
            RaiseEvent getMessage(MyMsg)
        End If
    End Function

    
End Class
