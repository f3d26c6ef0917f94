Imports System.Diagnostics

Public Class DispositivoTests
    <Fact>
    Public Sub UniqueInstanceTieneIlLucchettoEShellExecuteAvviaIlProgramma()
        ' Motore sets VOCE_TRACE and creates FlashPath before the utility calls run.
        Motore()
        Assert.True(VoceUtility.UniqueInstance())
        Dim lucchetto As String = Path.Combine(If(Environment.GetEnvironmentVariable("TMPDIR"), "/tmp"), "vo-ce.lock")
        ' flock -n exits with 1 when it cannot take the lock at once, so exit code 1 shows
        ' UniqueInstance still holds vo-ce.lock.
        Dim altro As Process = Process.Start("flock", "-n " & lucchetto & " true")
        altro.WaitForExit()
        Assert.Equal(1, altro.ExitCode)

        Dim creato As String = Path.Combine(Path.GetTempPath(), "vo-ce-shell.txt")
        File.Delete(creato)
        ' The path is given with backslashes, and the test expects /usr/bin/touch to run; the
        ' command runs in another process, hence the wait for the file.
        VoceUtility.ShellExecute("\usr\bin\touch", creato)
        Assert.True(Attendi(Function() File.Exists(creato)))
    End Sub

    <Fact>
    Public Sub IlDesktopRemotoRiceveIlTestoStartspeak()
        ' Carica reloads the settings, so the STARTSPEAK digit groups become the text startRDP
        ' receives, as the expected trace shows after the tab.
        Carica("STARTSPEAK=083084065082084")
        Dim segno As Long = Aiuto.Segno()
        Motore().RDP.Start()
        Motore().RDP.Close()
        Assert.Equal({"startRDP" & vbTab & "START", "stopRDP"}, Traccia(segno))
    End Sub

    <Fact>
    Public Sub LaTastieraSiAccendeESiSpegne()
        ' Toggles twice to show the keyboard can be turned on again after being turned off; it
        ' ends disabled.
        Platform.EnableSip()
        Assert.True(Platform.sip.Enabled)
        Platform.DisableSip()
        Assert.False(Platform.sip.Enabled)
        Platform.EnableSip()
        Assert.True(Platform.sip.Enabled)
        Platform.DisableSip()
    End Sub

    <Fact>
    Public Sub MacAddressDiParameterELaPrimaSchedaNonLoopback()
        Dim mac As String = MacDiQuestaMacchina()
        ' BitConverter.ToString writes uppercase hex pairs joined by hyphens, the same form
        ' MacDiQuestaMacchina builds.
        Assert.Equal(mac, BitConverter.ToString(Motore().PAR.MacAddress()))
    End Sub

    <Fact>
    Public Sub IlBeepSuonaSoloConBeepAttivo()
        ' A hand-built RIFF file: the array is 56 bytes (4+4+8+28+4+4+4) and its size field holds
        ' 40; the expected trace reports 48 bytes, which is that field plus the 8-byte RIFF
        ' header.
        Dim wav As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("RIFF"))
        wav.AddRange(BitConverter.GetBytes(36 + 4))
        wav.AddRange(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        wav.AddRange(New Byte(27) {})
        wav.AddRange(Text.Encoding.ASCII.GetBytes("data"))
        wav.AddRange(BitConverter.GetBytes(4))
        wav.AddRange(New Byte(3) {})
        File.WriteAllBytes(Engine.FlashPath & "\beep.wav", wav.ToArray())
        Carica("BEEP=1", "BEEPWAV=beep.wav")
        Dim segno As Long = Aiuto.Segno()
        Motore().PAR.Beep.DoBeep()
        Assert.Equal({"PlaySound WAVE 48 bytes"}, Traccia(segno))

        ' With BEEP=0, DoBeep must write nothing to the trace.
        Carica("BEEP=0")
        segno = Aiuto.Segno()
        Motore().PAR.Beep.DoBeep()
        Assert.Empty(Traccia(segno))
    End Sub

    <Fact>
    Public Sub LaFinestraRiceveIMessaggiOltreWmUser()
        Dim finestra As New MsgEngine
        Dim ricevuti As New List(Of MyMessage)
        AddHandler finestra.getMessage, Sub(messaggio As MyMessage) ricevuti.Add(messaggio)
        ' Both sends are checked straight after, so delivery happens within SendMessage; only the
        ' message numbered 2000 may reach the handler, and WM_CUSTOMMSG must not.
        MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(finestra.hwnd, MsgWindow.WM_CUSTOMMSG, 1, 2))
        MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(finestra.hwnd, 2000, 5, 6))
        Dim m As MyMessage = Assert.Single(ricevuti)
        Assert.Equal({2000L, 5L, 6L}, {m.msg, m.wparam, m.lparam})
        Assert.Equal(finestra.hwnd, m.hwnd)
    End Sub
End Class

''' <summary>
''' Checks licence handling when no valid licence exists, and where the machine id comes from.
''' </summary>
Public Class LicenzaTests
    <Fact>
    Public Sub NessunaLicenzaPassaEIdMacchinaVieneDalMotore()
        Dim ini As String = Path.Combine(Path.GetTempPath(), "vo-ce-licenza.ini")
        File.WriteAllText(ini, "TLW=ita" & vbCrLf)
        Dim par As Parameter = Motore().PAR
        ' addlicence stores the key in the settings file; the reload must then pass it to
        ' CheckSerialNumber.
        Assert.True(par.addlicence("CHIAVE-1234", ini))
        par.initStructureForINI()
        Dim segno As Long = Aiuto.Segno()
        Assert.Equal(VoceError.AllOK, par.LoadFromINI(ini, False))
        Assert.Contains("CheckSerialNumber" & vbTab & "CHIAVE-1234", Traccia(segno))
        Assert.False(par.Licenced)
        Assert.False(par.LicenceIsTemp() Or par.LicenceIsLight())
        Assert.False(New Licence().CheckLicence("CHIAVE-1234"))

        ' The id is compared with the last trace line, so it must be the value the engine's
        ' GetMachineId call returned.
        Dim id As String = New Licence().getMachineId()
        Assert.NotEqual("", id.Trim())
        Assert.Equal("GetMachineId" & vbTab & id, Traccia(segno).Last())
    End Sub
End Class

Public Class CodePageTests
    <Fact>
    Public Sub SenzaCodepageIlTestoRestaConCodepageVieneConvertito()
        ' A fresh Parameter, not the engine's, so the CODEPAGE line does not change settings that
        ' other tests use.
        Dim par As New Parameter(IntPtr.Zero)
        Assert.Equal("ABC", par.ConvertCodePage("ABC"))
        Assert.Equal("A", par.ConvertCodePageCh(65))
        ' The table is 166 characters with xyz at positions 64 to 66; once it is set, ABC maps to
        ' those three letters and code 31 yields an empty string.
        Dim tabella As String = New String("."c, 63) & "xyz" & New String("."c, 100)
        Assert.True(par.CheckLinea("CODEPAGE=" & tabella, False))
        Assert.Equal("xyz", par.ConvertCodePage("ABC"))
        Assert.Equal("y", par.ConvertCodePageCh(97))
        Assert.Equal("", par.ConvertCodePageCh(31))
    End Sub

    <Fact>
    Public Sub LaTabellaE2AVaAlSocket()
        ' 256 three-digit values counting down from 255, so entry 0 holds 255 and entry 255 holds
        ' 0.
        Dim tabella As String = String.Concat(Enumerable.Range(0, 256).Select(Function(i) (255 - i).ToString("000")))
        Carica("E2ATABLE=" & tabella)
        Assert.Equal(255, Motore().SOCKET.E2A(0))
        Assert.Equal(0, Motore().SOCKET.E2A(255))
    End Sub
End Class
