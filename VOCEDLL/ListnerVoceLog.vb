' Listens on a local TCP port for a single log client and forwards data from the host to whichever
' client was accepted last. StartServer binds a listener on every local interface and starts an
' asynchronous accept. Each accepted connection replaces the previous one, is wrapped in a
' LogSocket, and triggers a window message to the handle given at construction. The host drives
' both timers by calling Tick, and when the check timer expires with no live client it disposes
' the whole listener. Once disposed, no further window messages are sent and every entry point
' returns early.
Imports System.Net

Imports System.Net.Sockets
Imports System.Threading
Public Class ListnerVoceLog
    Implements IDisposable
    ''' <summary>
    ''' Message codes passed as both parameters of the window message; of these, the code here sends
    ''' only the two CLIENTLOG values, for example 6 and 6 on connect.
    ''' </summary>
    Public Const MSG_CLIENT_CONNESSO = 1
    Public Const MSG_CLIENT_DISCONNESSO = 2
    Public Const MSG_SHADOW_CONNESSO = 3
    Public Const MSG_SHADOW_DISCONNESSO = 4
    Public Const MSG_SERVER_DATI_RICEVUTI = 5


    Public Const MSG_CLIENTLOG_CONNESSO = 6
    Public Const MSG_CLIENTLOG_DISCONNESSO = 7
    Dim mHwnd As IntPtr
    ''' <summary>
    ''' Base for the notification id: every message goes out as wm_user + 300, which is 1024 + 300 =
    ''' 1324.
    ''' </summary>
    Dim wm_user As Integer = 1024

    'Timers
    Private WithEvents m_TimerTimeout As MyTimer
    ''' <summary>
    ''' Both timers start disabled and advance only through Tick, which forwards to each enabled
    ''' timer; the timeout timer object is shared with every LogSocket created on accept.
    ''' </summary>
    Private WithEvents m_TimerCheck As MyTimer
    'Socket che resta in ascolto di connessioni Remote Voce (in ingresso)
    Private VoceListen As Socket

    'Socket Remote voce (voce in ingresso)
    Private VoceClient As LogSocket

    'Socket che resta in ascolto sulla porta ShadowPort per ricevere da _
    'VoceNT i dati che ci sono arrivati sulla porta voce
    Private ShadowListen As Socket
    Private m_ShadowPort As Integer

    'Porta e indirizzo locale per accettare la connessione da VoceNT
    Private m_LocalPort As Integer
    Private m_LocalAddress As IPAddress

    ''' <summary>
    ''' Passed unchanged to every LogSocket created on accept.
    ''' </summary>
    Private m_RemotePort As Integer
    Private m_RemoteAddress As IPAddress

    ''' <summary>
    ''' Set when an accepted socket is wrapped and cleared by RemoveVoceClient when that LogSocket
    ''' closes; the next accept reads it to decide whether to close the old client first.
    ''' </summary>
    Private m_IsVoceConnected As Boolean = False
    Private m_IsShadowConnected As Boolean = False
    Dim m_shadow As Boolean = False

    Dim m_startspeak As String = ""
    Dim m_stopspeak As String = ""
    Dim m_startstr As String = ""
    Dim m_startfound As Boolean = False

    ''' <summary>
    ''' The string overload converts both strings with StrToPtrU, and their pointers become the
    ''' message parameters; note that wParam goes into the third CreateMessage argument and lParam
    ''' into the fourth.
    ''' </summary>
    Protected Sub InviaMessaggio(ByVal lParam As String, ByVal wParam As String)
        If disposedValue Then Exit Sub
        Dim ptr1 As IntPtr = StrToPtrU(lParam).szString
        Dim ptr2 As IntPtr = StrToPtrU(wParam).szString
        MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(mHwnd, wm_user + 300, ptr2, ptr1))
    End Sub

    ''' <summary>
    ''' Integer overload used for the connect and disconnect notifications, with both values passed
    ''' through unchanged.
    ''' </summary>
    Protected Sub InviaMessaggio(ByVal lParam As Integer, ByVal wParam As Integer)
        If disposedValue Then Exit Sub
        MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(mHwnd, wm_user + 300, wParam, lParam))
    End Sub

    ''' <summary>
    ''' The string becomes a pointer in the wParam slot, and the integer is sent as is in the lParam
    ''' slot.
    ''' </summary>
    Protected Sub InviaMessaggio(ByVal lParam As Integer, ByVal wParam As String)
        If disposedValue Then Exit Sub
        Dim ptr2 As IntPtr = StrToPtrU(wParam).szString
        MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(mHwnd, wm_user + 300, ptr2, lParam))
    End Sub
    ''' <summary>
    ''' Stores the handle and the local port, gives the check timer an interval of 1 and the timeout
    ''' timer the caller's Timeout, and leaves both timers disabled.
    ''' </summary>
    Public Sub New(ByVal Hwnd As IntPtr, ByVal LocalPort As Integer, ByVal LocalAddress As IPAddress, _
        ByVal Timeout As Integer)
        MyBase.New()
        Me.mHwnd = Hwnd
        Me.m_LocalPort = LocalPort
        Me.m_LocalAddress = LocalAddress

        Me.m_TimerCheck = New MyTimer
        Me.m_TimerCheck.Enabled = False
        Me.m_TimerCheck.Interval = 1

        Me.m_TimerTimeout = New MyTimer
        Me.m_TimerTimeout.Interval = Timeout
        Me.m_TimerTimeout.Enabled = False

    End Sub

    ''' <summary>
    ''' The setter rejects zero or negative ports, but the constructor writes the field directly and
    ''' skips this check.
    ''' </summary>
    Protected Property LocalPort() As Integer
        Get
            Return Me.m_LocalPort
        End Get
        Set(ByVal Value As Integer)
            If Value <= 0 Then
                Throw New ArgumentException()
            End If
            Me.m_LocalPort = Value
        End Set
    End Property

    ''' <summary>
    ''' BindVoceSocket binds to IPAddress.Any, so this value does not select the listening
    ''' interface.
    ''' </summary>
    Protected Property LocalAddress() As IPAddress
        Get
            Return Me.m_LocalAddress
        End Get
        Set(ByVal Value As IPAddress)
            If Value Is Nothing Then
                Throw New ArgumentNullException()
            End If

            Me.m_LocalAddress = Value
        End Set
    End Property

    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return Me.disposedValue
        End Get
    End Property

    Public ReadOnly Property HasVoiceConnected() As Boolean
        Get
            Return Me.m_IsVoceConnected
        End Get
    End Property

    ''' <summary>
    ''' Returns False after disposal or before the first accept; otherwise defers to the LogSocket's
    ''' own poll-based check.
    ''' </summary>
    Public Function IsClientConnected() As Boolean
        If IsDisposed Then Return False
        If VoceClient Is Nothing Then Return False
        Return VoceClient.IsClientConnected()
    End Function

    ''' <summary>
    ''' Binds first and then starts accepting; if either step throws, the result is False, and after
    ''' disposal the function returns its default of False.
    ''' </summary>
    Public Function StartServer() As Boolean
        If disposedValue Then Exit Function
        If Not Me.BindVoceSocket() Then

            Return False
        End If

        If Not Me.StartVoceSocket() Then

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stopping is the same as disposing, so the listener cannot be started again afterwards.
    ''' </summary>
    Public Function StopServer() As Boolean
        Me.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' The host must call this periodically, because neither timer is ticked anywhere else in this
    ''' class.
    ''' </summary>
    Public Sub Tick()
        If Me.m_TimerCheck.Enabled Then Me.m_TimerCheck.Tick()
        If Me.m_TimerTimeout.Enabled Then Me.m_TimerTimeout.Tick()
    End Sub

    Private Function StartVoceSocket() As Boolean
        If disposedValue Then Exit Function
        Try
            Me.VoceListen.BeginAccept( _
                New AsyncCallback(AddressOf Me.OnAcceptVoce), Me.VoceListen)
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function BindVoceSocket() As Boolean
        If disposedValue Then Exit Function
        Try

            Me.VoceListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Me.VoceListen.Bind(New IPEndPoint(IPAddress.Any, Me.m_LocalPort))
            ' A backlog of 2 lets the system queue up to two pending connections while the single
            ' accept is being re-armed.
            Me.VoceListen.Listen(2)
        Catch e As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Runs once per completed accept and re-arms the next accept, so exactly one accept is pending
    ''' at a time.
    ''' </summary>
    Private Sub OnAcceptVoce(ByVal ar As IAsyncResult)
        If disposedValue Then Exit Sub
        If Me.VoceListen Is Nothing Then Return

        If Me.IsDisposed Then Return


        Dim remoteName As String = ""
        Dim clientSocket As Socket

        ' Only one client is kept. Closing the old one fires its close callback, which clears the
        ' flag and sends the disconnect message before the connect message for the new client.
        If Me.m_IsVoceConnected Then

            Try
                Me.VoceClient.Dispose()
            Catch e As Exception
            End Try

        End If

        Try
            ' This throws once Dispose has closed the listener; returning here ends the accept
            ' loop without re-arming it.
            clientSocket = Me.VoceListen.EndAccept(ar)
        Catch e As Exception

            Return
        End Try

        If clientSocket Is Nothing Then Return

        remoteName = CType(clientSocket.RemoteEndPoint, _
            IPEndPoint).Address.ToString()

        Try
            Me.VoceClient = New LogSocket( _
                clientSocket, _
                New SocketChiusa(AddressOf Me.RemoveVoceClient), _
                New SocketDatiRicevuti(AddressOf Me.DatiRicevutiVoceClient), _
                Me.m_RemoteAddress, _
                Me.m_RemotePort, _
                Me.m_TimerTimeout _
            )
            Me.m_IsVoceConnected = True
            InviaMessaggio(MSG_CLIENTLOG_CONNESSO, MSG_CLIENTLOG_CONNESSO)

        Catch e As Exception


        End Try

        ' The accept is re-armed even if wrapping the socket failed, so the server keeps
        ' accepting.
        Me.StartVoceSocket()
    End Sub
    ''' <summary>
    ''' Data received from the log client is ignored.
    ''' </summary>
    Private Sub DatiRicevutiVoceClient(ByVal Sender As Object, ByVal e As DatiRicevutiEventArgs)

    End Sub

    ''' <summary>
    ''' The flag is cleared even after disposal. During Dispose the client closes before
    ''' disposedValue is set, so this disconnect message is still sent.
    ''' </summary>
    Private Sub RemoveVoceClient(ByVal Sender As Object, ByVal e As EventArgs)
        Me.m_IsVoceConnected = False
        If disposedValue Then Exit Sub
        InviaMessaggio(MSG_CLIENTLOG_DISCONNESSO, MSG_CLIENTLOG_DISCONNESSO)
    End Sub
    'IDisposable
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Closes the client first, which may send its disconnect message, then closes the
        ' listener, which ends the pending accept with an exception in OnAcceptVoce.
        If Not Me.disposedValue Then
            If disposing Then
                If Not Me.VoceClient Is Nothing Then
                    Try
                        Me.VoceClient.Dispose()
                    Catch e As Exception
                    End Try
                End If
                If Not Me.VoceListen Is Nothing Then
                    Try
                    Catch e As SocketException
                    End Try
                    Try
                        Me.VoceListen.Close()
                    Catch
                    End Try
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' An expiry with no live client disposes the whole listener, not just the client.
    ''' </summary>
    Private Sub m_TimerCheck_Expired() Handles m_TimerCheck.Expired
        If Not Me.IsClientConnected Then
            Me.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Sends nothing until a client has connected: VoceClient is Nothing until the first accept.
    ''' The two-byte array sends only its first byte.
    ''' </summary>
    Public Sub sendToLog(ByVal b As Byte)
        Dim b_array(1) As Byte
        b_array(0) = b
        If Not VoceClient Is Nothing Then VoceClient.SendDatiToClient(b_array, 1)
    End Sub

    ''' <summary>
    ''' Sends the first lenArray bytes of b; before any client has been accepted it does nothing.
    ''' </summary>
    Public Sub sendToLog(ByVal b() As Byte, ByVal lenArray As Integer)
        If Not VoceClient Is Nothing Then VoceClient.SendDatiToClient(b, lenArray)
    End Sub
    ''' <summary>
    ''' LogSocket encodes the string as ASCII before sending it.
    ''' </summary>
    Public Sub sendToLog(ByVal dati As String)
        If Not VoceClient Is Nothing Then VoceClient.SendDatiToClient(dati)
    End Sub
End Class
