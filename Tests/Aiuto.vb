<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the engine as the program takes it, the stand-in's trace, settings files.
''' </summary>
Friend Module Aiuto
    Public ReadOnly TraceFile As String = Path.Combine(Path.GetTempPath(), "vo-ce-tests-trace.log")

    ''' <summary>
    ''' The engine, once the stand-in traces to TraceFile.
    ''' </summary>
    Public Function Motore() As Engine
        Environment.SetEnvironmentVariable("VOCE_TRACE", TraceFile)
        Directory.CreateDirectory(Engine.FlashPath)
        Return Engine.Instance
    End Function

    Public Function Segno() As Long
        Return If(File.Exists(TraceFile), New FileInfo(TraceFile).Length, 0)
    End Function

    ''' <summary>
    ''' The trace lines written since the mark.
    ''' </summary>
    Public Function Traccia(ByVal segno As Long) As String()
        Dim testo As String = File.ReadAllText(TraceFile)
        Return testo.Substring(CInt(segno)).Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function Attendi(ByVal condizione As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim fine As Date = Now.AddMilliseconds(ms)
        While Not condizione()
            If Now > fine Then Return False
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' The address of the first network interface that is not loopback, as /sys/class/net lists them.
    ''' </summary>
    Public Function MacDiQuestaMacchina() As String
        Dim scheda As String = (From d In Directory.GetDirectories("/sys/class/net") Order By Path.GetFileName(d) Where File.ReadAllText(d & "/type").Trim() <> "772").First()
        Return File.ReadAllText(scheda & "/address").Trim().ToUpper().Replace(":", "-")
    End Function

    Public Function PortaLibera() As Integer
        Dim libera As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        libera.Start()
        Dim porta As Integer = CType(libera.LocalEndpoint, Net.IPEndPoint).Port
        libera.Stop()
        Return porta
    End Function

    ''' <summary>
    ''' Writes a settings file (CRLF line ends) and loads it as the program does.
    ''' </summary>
    Public Function Carica(ByVal ParamArray righe() As String) As VoceError
        Dim ini As String = Path.Combine(Path.GetTempPath(), "vo-ce-tests.ini")
        File.WriteAllText(ini, String.Join(vbCrLf, righe) & vbCrLf)
        Motore().PAR.initStructureForINI()
        Return Motore().PAR.LoadFromINI(ini, False)
    End Function
End Module
