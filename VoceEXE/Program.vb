Module Program
    ''' <summary>
    ''' Shows the MAC address, loads the settings file (the first argument, else vo-ce.ini in
    ''' Engine.FlashPath), starts speech and recognition, and stops them when Enter is pressed.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Console.WriteLine("MAC address: " & New MacAddress().MacAddressText)
        Dim motore As Engine = Engine.Instance
        Dim ini As String = If(args.Length > 0, args(0), Engine.FlashPath & "\vo-ce.ini")
        Console.WriteLine("Settings " & ini & ": " & motore.PAR.LoadFromINI(ini, False).ToString)
        Console.WriteLine("Speech: " & motore.TTS.Initialize(motore.PAR.tlw).ToString)
        Console.WriteLine("Recognition: " & motore.ASR.Initialize().ToString)
        If motore.PAR.RunAsrAtStartup Then Console.WriteLine("Recognition started: " & motore.ASR.Start_Asr().ToString)
        If motore.PAR.Rdp Then
            motore.RDP.Start()
            Console.WriteLine("Remote desktop started")
        End If
        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        If motore.PAR.Rdp Then motore.RDP.Close()
        If motore.ASR.State Then Console.WriteLine("Recognition stopped: " & motore.ASR.Stop_ASR().ToString)
        Console.WriteLine("Recognition uninitialized: " & motore.ASR.UnInitialize().ToString)
        motore.TTS.destroy()
        Console.WriteLine("Speech uninitialized")
        ' Ends the process with the performance log's thread, which the library keeps running.
        Environment.Exit(0)
    End Sub
End Module
