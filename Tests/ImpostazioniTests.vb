''' <summary>
''' Loads one settings file holding each supported line shape and checks what each setting becomes,
''' then checks the error for a missing file. Carica resets the structure first, so only these lines
''' count, and malformed lines are dropped while the load still reports AllOK.
''' </summary>
Public Class ImpostazioniTests
    <Fact>
    Public Sub OgniFormaDiRigaVieneLettaELaRigaMalformataSaltata()
        Dim par As Parameter = Motore().PAR
        ' The spaces around key and value in rate = 20 are trimmed; senza uguale has no =, and
        ' RERUCH9=rotta lacks the fields of RERUCH1, so both are skipped.
        Dim esito As VoceError = Carica("VOLUME=75", " rate = 20 ", "TLW=eng", "RUNASRATSTARTUP=1", "senza uguale",
            "RERUCH9=rotta", "WORD1=ok-079075%?#", "REGEX1=num-\d\d-x", "REGEX2=piu-\d+-x", "RERUCH1=n-r-500-a.b", "REGRUL1=m-s-c.d",
            "TTSREGEX1=a-b---c", "DEVICE1=lettore.dll", "CUSTOM1=rom.dll", "STARTSPEAK=027065", "TIMEOUT=12")

        Assert.Equal(VoceError.AllOK, esito)
        Assert.Equal(75, par.Volume)
        Assert.Equal(20, par.Rate)
        Assert.Equal("eng", par.tlw)
        Assert.True(par.RunAsrAtStartup)
        ' STARTSPEAK is read in three-digit decimal groups: 027 gives ESC and 065 gives A.
        Assert.Equal(ChrW(27) & "A", par.STARTSPEAK)
        Assert.Equal(12, par.timeout)
        Dim parola As Answer = par.Remapping.Check("ok")
        Assert.Equal("OK", parola.WordTo)
        ' The word is given as the digit groups 079075, which give OK, and the trailing %?# must
        ' set all three flags.
        Assert.True(parola.AutoEnter And parola.ASKConfirm And parola.NoAutoenter)
        Assert.Equal("\d\d-x", par.RegularyExpressions.Check("num").regex)
        Assert.False(par.RegularyExpressions.Check("num").ActiveBoth)
        Assert.Equal("\d+-x", par.RegularyExpressions.Check("piu").regex)
        Dim reruch As Regex = par.RegularyExpressions.Check("n")
        ' RERUCH1=n-r-500-a.b splits into name n, rule r, check value 500 and regex a.b.
        Assert.Equal({"r", "a.b", "500"}, {reruch.rule, reruch.regex, reruch.checkrule.ToString()})
        Assert.Equal("s", par.RegularyExpressions.Check("m").rule)
        Assert.Null(par.RegularyExpressions.Check("rotta"))
        ' TTSREGEX splits on ---, so a-b keeps its dash as the pattern.
        Assert.Equal("c", par.myRegexTTS.Check("a-b").ReplaceString)
        Assert.Equal("lettore.dll", par.DeviceDLLList.GetByName("lett"))
        Assert.Equal("rom.dll", par.CustomDllList.GetByName(""))
    End Sub

    <Fact>
    Public Sub UnFileMancanteDaParameterFileNotExist()
        Assert.Equal(VoceError.ParameterFileNotExist, Motore().PAR.LoadFromINI(Path.Combine(Path.GetTempPath(), "manca.ini"), False))
    End Sub
End Class
