' Stand-in for Microsoft.WindowsCE.Forms.InputPanel of the device's forms library: the soft keyboard,
' shown while Enabled; a disposed panel can no longer be switched.
Public Class InputPanel
    Implements IDisposable
    Private m_enabled As Boolean
    Private m_disposed As Boolean

    Public Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
        Set(ByVal value As Boolean)
            If m_disposed Then Throw New ObjectDisposedException("InputPanel")
            m_enabled = value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        m_disposed = True
    End Sub
End Class
