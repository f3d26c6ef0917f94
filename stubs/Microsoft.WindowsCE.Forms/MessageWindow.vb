' Stand-in for Microsoft.WindowsCE.Forms.MessageWindow of the device's forms library: a hidden window
' with a handle of its own. SendMessage hands a message at once to the window it names; a background
' thread takes the messages posted through coredll's PostMessageW and hands each to its window
' (GetMessageW gives -1 when it has waited a while for none).
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class MessageWindow
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MSG
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public ptX As Integer
        Public ptY As Integer
    End Structure

    Private Declare Function GetMessageW Lib "coredll" (ByRef lpMsg As MSG, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Integer

    Private Shared ReadOnly windows As New Dictionary(Of IntPtr, MessageWindow)
    Private Shared lastHwnd As Integer = &H10000
    Private Shared pump As Thread
    Private ReadOnly m_hwnd As IntPtr

    Public Sub New()
        SyncLock windows
            lastHwnd += 1
            m_hwnd = New IntPtr(lastHwnd)
            windows(m_hwnd) = Me
            If pump Is Nothing Then
                pump = New Thread(AddressOf PumpMessages)
                pump.IsBackground = True
                pump.Start()
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property Hwnd() As IntPtr
        Get
            Return m_hwnd
        End Get
    End Property

    Protected Overridable Sub WndProc(ByRef m As Message)
    End Sub

    Public Shared Sub SendMessage(ByRef m As Message)
        Dim window As MessageWindow = Nothing
        SyncLock windows
            windows.TryGetValue(m.HWnd, window)
        End SyncLock
        If window IsNot Nothing Then window.WndProc(m)
    End Sub

    Private Shared Sub PumpMessages()
        Dim posted As MSG
        Dim result As Integer = GetMessageW(posted, IntPtr.Zero, 0, 0)
        While result <> 0
            If result > 0 Then SendMessage(Message.Create(posted.hwnd, posted.message, posted.wParam, posted.lParam))
            result = GetMessageW(posted, IntPtr.Zero, 0, 0)
        End While
    End Sub
End Class
