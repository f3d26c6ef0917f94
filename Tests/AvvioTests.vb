Imports System.Diagnostics

Public Class AvvioTests
    <Fact>
    Public Sub IlProgrammaMostraMacCaricaLeImpostazioniEAvviaVoceERiconoscimento()
        Dim ini As String = Path.Combine(Path.GetTempPath(), "vo-ce-avvio.ini")
        File.WriteAllText(ini, "TLW=ita" & vbCrLf & "VOLUME=70" & vbCrLf & "RATE=30" & vbCrLf & "VOCESTARTED=pronto" & vbCrLf & "RUNASRATSTARTUP=1" & vbCrLf)
        Dim traccia As String = Path.Combine(Path.GetTempPath(), "vo-ce-avvio-trace.log")
        File.Delete(traccia)
        ' Runs the built program under mono with the settings file as its argument; VOCE_TRACE
        ' points its trace at a fresh file deleted just above.
        Dim info As New ProcessStartInfo("mono", "VoceEXE.exe """ & ini & """")
        info.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("VOCE_TRACE") = traccia
        Dim programma As Process = Process.Start(info)
        ' A newline is sent first; ReadToEnd then returns only once the program closes its output,
        ' and WaitForExit allows 30 seconds.
        programma.StandardInput.WriteLine()
        Dim uscita As String = programma.StandardOutput.ReadToEnd()
        Assert.True(programma.WaitForExit(30000))

        Dim mac As String = MacDiQuestaMacchina()
        Assert.Contains("MAC address: " & mac, uscita)
        ' The line at index 1, splitting on LF, must report AllOK.
        Assert.Contains(": AllOK", uscita.Split(ChrW(10))(1))
        Assert.Contains("Speech: AllOK", uscita)
        Assert.Contains("Recognition: AllOK", uscita)
        Assert.Contains("Recognition started: AllOK", uscita)
        ' Startup speech carries the volume 70 and rate 30 escape tags from the settings before
        ' the VOCESTARTED text.
        Assert.Contains("SpeakTTSUnicode" & vbTab & ChrW(27) & "\vol=70\ " & ChrW(27) & "\rate=30\ pronto", File.ReadAllText(traccia))
    End Sub
End Class
