' Wraps one accepted TCP connection used to push log data, and closes it on the first failure.
' Send methods write synchronously and call Dispose when a send throws or returns 0 or less.
' Dispose runs only once: it shuts down and closes the socket, then invokes the close callback
' supplied by the owner. A shared timeout timer also disposes the connection when it expires. The
' receive callbacks chain BeginReceive calls into one fixed buffer and hand each chunk to the data
' callback.
Imports System
Imports System.Net

Imports System.Net.Sockets
Imports System.Text
Friend Class LogSocket
    Implements IDisposable
    ''' <summary>
    ''' Returns "" once the socket is closed or when its remote endpoint cannot be read.
    ''' </summary>
    Public ReadOnly Property IpAddress() As String
        Get
            If Not ClientSocket Is Nothing Then
                Try
                    Return CType(ClientSocket.RemoteEndPoint, _
                        IPEndPoint).Address.ToString()
                Catch e As Exception
                    Return ""
                End Try
            Else
                Return ""
            End If
        End Get
    End Property
    Friend _SocketChiusa As SocketChiusa


    Friend _SocketDatiRicevuti As SocketDatiRicevuti


    '--- vars
    Private Disposed As Boolean
    Private ClientSocket As Socket
    ''' <summary>
    ''' A VB array declared with (4096) has 4097 elements, and Buffer hands this whole array to each
    ''' receive.
    ''' </summary>
    Private m_Buffer(4096) As Byte
    Private m_RemoteBuffer(4096) As Byte


    ''' <summary>
    ''' Only the socket, the two callbacks and the timer are stored; the remote address and port
    ''' arguments are not kept.
    ''' </summary>
    Public Sub New( _
         ByVal ClientSocket As Socket, _
         ByVal TerminaleDisconnesso As SocketChiusa, _
         ByVal DatiRicevuti As SocketDatiRicevuti, _
         ByVal RemoteAddress As IPAddress, _
         ByVal RemotePort As Integer, _
         ByVal m_Timer As MyTimer _
    )
        Me.ClientSocket = ClientSocket
        Me.m_timeoutTimer = m_Timer

        Me._SocketChiusa = TerminaleDisconnesso
        Me._SocketDatiRicevuti = DatiRicevuti
    End Sub

    ''' <summary>
    ''' Disposed is set before anything else, so a send or timer call made from inside the close
    ''' callback returns at once. Shutdown errors are ignored so that Close still runs, and the
    ''' callback receives Nothing as its EventArgs.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Disposed Then Exit Sub
        Disposed = True

        Try
            ClientSocket.Shutdown(SocketShutdown.Both)
        Catch e As Exception
        End Try

        Try

            If Not ClientSocket Is Nothing Then ClientSocket.Close()
            ClientSocket = Nothing

            If Not Me._SocketChiusa Is Nothing Then
                Me._SocketChiusa.Invoke(Me, Nothing)
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A zero length sends nothing and keeps the connection open, while a send that returns 0 or
    ''' less, or throws, closes it.
    ''' </summary>
    Public Sub SendDatiToClient(ByVal Buffer() As Byte, ByVal len_buffer As Integer)
        If Disposed Then Exit Sub

        Try
            If len_buffer = 0 Then Exit Sub
            'Sending reply to application
            Dim ret As Integer = ClientSocket.Send(Buffer, len_buffer, SocketFlags.None)
            If ret <= 0 Then
                Dispose()
            End If
        Catch e As Exception
            Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' ASCII encoding gives one byte per character, with non-ASCII characters becoming '?', so
    ''' Comando.Length equals the byte count. byts and ret are fields reused by every call.
    ''' </summary>
    Public Sub SendDatiToClient(ByVal Comando As String)
        If Disposed Then Exit Sub

        Try
            If Comando.Length = 0 Then Exit Sub
            'Sending reply to application
            byts = System.Text.Encoding.ASCII.GetBytes(Comando)
            ret = ClientSocket.Send(byts, Comando.Length, SocketFlags.None)
            If ret <= 0 Then
                Dispose()
            End If
        Catch e As Exception
            Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A 1-microsecond poll that reports the socket readable while Available is 0 means the peer
    ''' has closed. If anything throws, the connection is disposed and the function returns its
    ''' default of False.
    ''' </summary>
    Public Function IsClientConnected() As Boolean

        Try

            If Disposed Then Return False
            If ClientSocket Is Nothing Then Return False
            If ClientSocket.Connected = False Then Return False
            If ClientSocket.Poll(1, SelectMode.SelectRead) And ClientSocket.Available = 0 Then
                Return False
            End If
            Return True
        Catch e As Exception
            Dispose()
        End Try
    End Function

    Private Sub OnClientReceive(ByVal Ar As IAsyncResult)
        Try
            ' Nothing received means the peer has closed the connection.
            Dim ricevuti As Integer = ClientSocket.EndReceive(Ar)
            If ricevuti <= 0 Then
                Dispose()
                Exit Sub
            End If
            If Not Me._SocketDatiRicevuti Is Nothing Then
                Me._SocketDatiRicevuti.Invoke(Me, New DatiRicevutiEventArgs(Buffer, 0, ricevuti))
            End If
            ' The same buffer is reused for every receive, so the data callback must consume its
            ' bytes before returning.
            ClientSocket.BeginReceive(Buffer, 0, Buffer.Length, 0, New AsyncCallback(AddressOf Me.OnClientReceive), ClientSocket)
        Catch e As Exception
            Dispose()
        End Try
    End Sub

    Private Sub OnRemoteConnected(ByVal Ar As IAsyncResult)

        Try
            If Disposed Then Exit Sub
            ClientSocket.BeginReceive(Buffer, 0, Buffer.Length, 0, New AsyncCallback(AddressOf Me.OnClientReceive), ClientSocket)
        Catch e As Exception
            Dispose()
        End Try
    End Sub

    Private WithEvents m_timeoutTimer As MyTimer
    ''' <summary>
    ''' Every LogSocket handles the same shared timer. The timer is disabled before disposing so it
    ''' stops firing, and sockets already disposed return early from Dispose.
    ''' </summary>
    Private Sub m_timeoutTimer_Expired() Handles m_timeoutTimer.Expired
        m_timeoutTimer.Enabled = False

        Dispose()
    End Sub
    Dim byts() As Byte
    Protected ReadOnly Property Buffer() As Byte()
        Get
            Return m_Buffer
        End Get
    End Property
    Protected ReadOnly Property RemoteBuffer() As Byte()
        Get
            Return m_RemoteBuffer
        End Get
    End Property
    Dim ret As Integer
End Class
