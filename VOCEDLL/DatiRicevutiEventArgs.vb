''' <summary>
''' Carries a received byte buffer with a start index and a length as event data. The constructor
''' keeps the caller's array reference, so the field initializer's array is always replaced and
''' later changes to the caller's array show through Buffer.
''' </summary>
Class DatiRicevutiEventArgs
Inherits EventArgs

	Private m_Buffer(4096) As Byte
    Private m_Index As Integer
    Private m_Lenght As Integer

    Public ReadOnly Property Buffer() As Byte()
        Get
            Return m_Buffer
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return m_Index
        End Get
    End Property

    ''' <summary>
    ''' Lenght is the only settable member, so a handler can change the reported length after the
    ''' event is raised.
    ''' </summary>
    Public Property Lenght() As Integer
        Get
            Return m_Lenght
        End Get
        Set(ByVal Value As Integer)
            m_Lenght = Value
        End Set
    End Property

    Public Sub New(ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Lenght As Integer)
        m_Buffer = Buffer
        m_Index = Index
        m_Lenght = Lenght
    End Sub

End Class
