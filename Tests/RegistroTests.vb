Imports System.Net.Sockets
Imports System.Text

Public Class RegistroTests
    ''' <summary>
    ''' The records of the log file from the given offset: type, text.
    ''' </summary>
    Private Shared Function Record(ByVal da As Long) As List(Of KeyValuePair(Of Integer, String))
        Dim dati As Byte() = File.ReadAllBytes(Engine.LogFileName)
        Dim elenco As New List(Of KeyValuePair(Of Integer, String))
        Dim i As Integer = CInt(da)
        While i + 28 <= dati.Length
            Dim lunghezza As Integer = CInt(Encoding.UTF8.GetString(dati, i + 20, 8).Trim())
            elenco.Add(New KeyValuePair(Of Integer, String)(dati(i), Encoding.UTF8.GetString(dati, i + 28, lunghezza)))
            i += 28 + lunghezza
        End While
        Return elenco
    End Function

    ''' <summary>
    ''' Zero when the log file does not exist yet.
    ''' </summary>
    Private Shared Function Lunghezza() As Long
        Return If(File.Exists(Engine.LogFileName), New FileInfo(Engine.LogFileName).Length, 0)
    End Function

    <Fact>
    Public Sub IlFileRegistroIniziaConLaVersioneRuotaEFiltraPerLivello()
        Carica("LOGTOFILE=1")
        ' Writes keep being pushed until the file appears, since the log is written after the call
        ' returns; the pause lets queued writes finish.
        Assert.True(Attendi(Function()
                                VoceUtility.addtolog("spinta", LogType.ErrorData)
                                Return Lunghezza() > 0
                            End Function))
        Threading.Thread.Sleep(500)
        ' Replaces the log with 2,000,001 zero bytes to push it over the rotation size.
        File.WriteAllBytes(Engine.LogFileName, New Byte(2000000) {})
        ' At LOGTOFILE=1, LogData must be filtered out.
        VoceUtility.addtolog("non scritto", LogType.LogData)
        Assert.True(Attendi(Function()
                                VoceUtility.addtolog("errore scritto", LogType.ErrorData)
                                Return Lunghezza() < 2000000
                            End Function))
        Threading.Thread.Sleep(500)

        ' The .old file keeps exactly the padding size, so nothing was appended before the rename;
        ' the new file opens with a type 2 Version record and holds the error as type 91.
        Assert.Equal(2000001, New FileInfo(Engine.LogFileName & ".old").Length)
        Dim elenco = Record(0)
        Assert.Equal(2, elenco(0).Key)
        Assert.StartsWith("Version: ", elenco(0).Value)
        Assert.Contains(New KeyValuePair(Of Integer, String)(91, "errore scritto"), elenco)
        Assert.DoesNotContain(elenco, Function(r) r.Value = "non scritto")
    End Sub

    <Fact>
    Public Sub IlRegistroPrestazioniScriveRecordDiTipoUno()
        Dim da As Long = Lunghezza()
        Carica("LOGTOFILE=6", "PERFLOGINTERVAL=200")
        Try
            ' Perf sampling every 200 ms must add a type 1 CPU record within 10 seconds.
            Assert.True(Attendi(Function() Lunghezza() > da AndAlso Record(da).Exists(Function(r) r.Key = 1 AndAlso r.Value.StartsWith("CPU ")), 10000))
        Finally
            ' Stops the sampler and clears the interval and the file level so that later logs hold
            ' no perf records.
            LogPerf.StopLog()
            Motore().PAR.PerfLogInterval = 0
            VoceUtility.LogToFile = 0
        End Try
        Dim campione As String = Record(da).First(Function(r) r.Key = 1).Value
        ' The CPU figure may be negative; physical memory must be nonzero.
        Assert.Matches("^CPU -?\d+ - Phys [1-9]\d* - Virt \d+$", campione)
    End Sub

    <Fact>
    Public Sub IlRegistroPrestazioniRiavviatoCampionaDaUnSoloThread()
        Dim finestra As New MsgEngine
        ' Collects the id of the thread each delivered message runs on; after a stop and restart,
        ' one second of samples must show exactly one id.
        Dim threads As New HashSet(Of Integer)
        AddHandler finestra.getMessage, Sub(m As MyMessage)
                                            SyncLock threads : threads.Add(Threading.Thread.CurrentThread.ManagedThreadId) : End SyncLock
                                        End Sub
        LogPerf.StartLog(200, finestra.hwnd.ToInt64(), 6)
        Assert.True(Attendi(Function() threads.Count > 0))
        LogPerf.StopLog()
        SyncLock threads : threads.Clear() : End SyncLock
        LogPerf.StartLog(200, finestra.hwnd.ToInt64(), 6)
        Threading.Thread.Sleep(1000)
        LogPerf.StopLog()
        Assert.Equal(1, threads.Count)
    End Sub

    <Fact>
    Public Sub IlRegistroTcpInviaIRecordAlClienteEAvvisaLaFinestra()
        Dim finestra As New MsgEngine
        Dim avvisi As New List(Of Long)
        AddHandler finestra.getMessage, Sub(m As MyMessage)
                                            If m.msg = 1324 Then SyncLock avvisi : avvisi.Add(m.wparam) : End SyncLock
                                        End Sub
        Dim porta As Integer = PortaLibera()
        ' With no client connected, sendToLog must return without failing.
        Call New ListnerVoceLog(finestra.hwnd, porta, Nothing, 10).sendToLog("nessun cliente")
        Carica("TCPLOG=5")
        ' TCPLOG=5 turns socket logging on; messages numbered 1324 carry the connection state in
        ' wparam.
        VoceUtility.StartLogToSocket(finestra.hwnd.ToInt64(), porta, 10)
        Using cliente As New TcpClient("127.0.0.1", porta)
            Assert.True(Attendi(Function() avvisi.Contains(ListnerVoceLog.MSG_CLIENTLOG_CONNESSO)))
            VoceUtility.addtolog("in rete", LogType.LogData)
            ' One type byte, 19 more header bytes, an 8-byte length field and the 7 characters of
            ' "in rete" make 35 bytes.
            Dim atteso As Integer = 1 + 19 + 8 + 7
            Dim ricevuti(atteso - 1) As Byte
            Dim letti As Integer = 0
            cliente.ReceiveTimeout = 5000
            ' Read may return fewer bytes than asked, so it loops; ReceiveTimeout turns a missing
            ' record into an exception instead of a hang.
            While letti < atteso
                letti += cliente.GetStream().Read(ricevuti, letti, atteso - letti)
            End While
            ' LogData goes out as type 90; bytes 20 to 34 hold the length 7 padded to eight
            ' characters, then the text.
            Assert.Equal(90, ricevuti(0))
            Assert.Equal("7       in rete", Encoding.ASCII.GetString(ricevuti, 20, 15))
            VoceUtility.StopLogToSocket()
        End Using
        VoceUtility.LogToTcp = 0
        ' Exactly two notices are expected, in order: 6 on connecting and 7 after StopLogToSocket.
        Assert.Equal({6L, 7L}, avvisi)
    End Sub
End Class
