''' <summary>
''' Checks how the recognizer is set up and switched: file paths passed at initialisation, rule and
''' regex changes, grammar and BNF swaps, restart after a stop while speech plays, confirmation
''' steps and recognition from recorded samples. Most tests get a running recognizer from Avviato,
''' then read the trace lines written since a Segno mark. Files named in settings are created empty
''' under FlashPath through the File helper, and the trace shows them under /vo-ce/.
''' </summary>
Public Class RiconoscimentoTests
    ''' <summary>
    ''' Hides IO.File inside this class, which is why other calls here spell out IO.File; it creates
    ''' an empty file under FlashPath and returns its path.
    ''' </summary>
    Private Shared Function File(ByVal nome As String) As String
        Dim percorso As String = Engine.FlashPath & "\" & nome
        IO.File.WriteAllText(percorso, "")
        Return percorso
    End Function

    Private Shared Function Avviato() As m_ASR
        Dim asr As m_ASR = Motore().ASR
        ' Turns off full duplex and FTP, waits out any pending after-end action, then starts
        ' recognition if it is stopped.
        Motore().PAR.fullDupleax = False
        Motore().PAR.FTPADDR = ""
        Assert.True(Attendi(Function() asr.ActionASRAfterEnd = ActASRAfterEnd.NoAction))
        If Not asr.State Then asr.Start_Asr()
        Return asr
    End Function

    <Fact>
    Public Sub InitializePassaBnfDizionarioEProfiloSottoFlashPath()
        File("avvio.dct")
        File("avvio.spa")
        Carica("CONTEXTNAME=avvio.bnf", "DCTNAME=avvio.dct", "SZPROFILE=avvio.spa", "DATFILE=dati.dat")
        Dim segno As Long = Aiuto.Segno()
        Assert.Equal(VoceError.AllOK, Motore().ASR.Initialize())
        ' DATFILE goes through unchanged, while the BNF, dictionary and profile get the /vo-ce/
        ' path; the starting rule is <start>.
        Assert.Contains("InitASRBNF" & vbTab & "dati.dat" & vbTab & "/vo-ce/avvio.bnf" & vbTab & "/vo-ce/avvio.dct" & vbTab & "/vo-ce/avvio.spa" & vbTab & "<start>", Traccia(segno))
    End Sub

    <Fact>
    Public Sub ChangeRuleDiUnaRegexImpostaActualregexConIComandiSpeciali()
        Carica("REGEX1=cifre-\d\d", "REGRUL1=menu-<menu>-uno|due", "MUTESTR=zitto", "FULLDUPLEX=1")
        Dim asr As m_ASR = Motore().ASR
        Dim segno As Long = Aiuto.Segno()

        Assert.Equal(VoceError.AllOK, asr.ChangeRule("cifre"))
        ' With FULLDUPLEX=1, the MUTESTR word is appended after the rule's regex as an anchored
        ' whole-text alternative; StartsWith leaves room for further alternatives.
        Assert.StartsWith("\d\d|\Azitto\z", asr.Actualregex)
        Assert.Equal(VoceError.AllOK, asr.ChangeRule("menu"))
        ' REGRUL splits into name menu, rule <menu> and regex uno|due, and the rule is also sent
        ' to the engine.
        Assert.StartsWith("uno|due|", asr.Actualregex)
        Assert.Equal("<menu>", asr.ActualRule)
        Assert.Contains("ChangeRuleASR" & vbTab & "<menu>", Traccia(segno))
        Motore().PAR.fullDupleax = False
    End Sub

    <Fact>
    Public Sub SwapRuleEReSwapRuleRipristinanoLaRegola()
        Dim asr As m_ASR = Avviato()
        asr.ChangeRule("<prima>")
        ' SwapRule keeps the current rule so that ReSwapRule can put <prima> back.
        asr.SwapRule("<altra>")
        Assert.Equal("<altra>", asr.ActualRule)
        asr.ReSwapRule()
        Assert.Equal("<prima>", asr.ActualRule)
    End Sub

    <Fact>
    Public Sub ChangeBNFReinizializzaQuandoIlMotoreRiportaLoStop()
        Dim asr As m_ASR = Avviato()
        File("nuova.bnf")
        Dim segno As Long = Aiuto.Segno()
        Assert.Equal(VoceError.AllOK, asr.ChangeBNF("nuova.bnf"))
        ' ChangeBNF returns before the reinitialisation, which follows the engine's stop report;
        ' afterwards no action is pending and recognition stays stopped.
        Assert.True(Attendi(Function() Traccia(segno).Any(Function(r) r.StartsWith("InitASRBNF") AndAlso r.Contains("/vo-ce/nuova.bnf"))))
        Assert.True(Attendi(Function() asr.ActionASRAfterEnd = ActASRAfterEnd.NoAction))
        Assert.False(asr.State)
    End Sub

    <Fact>
    Public Sub UnaGrammaticaMancanteSenzaFtpNonCambiaNulla()
        Dim asr As m_ASR = Avviato()
        ' Without FTP nothing is fetched, so each change fails with its code, a missing profile
        ' reporting the grammar code, and recognition keeps running.
        Assert.Equal(VoceError.VOCE_ASR_GRAMMARNOTEXISTS, asr.ChangeGrammar("manca.grm"))
        Assert.Equal(VoceError.VOCE_ASR_BNFNOTEXISTS, asr.ChangeBNF("manca.bnf"))
        Assert.Equal(VoceError.VOCE_ASR_GRAMMARNOTEXISTS, asr.ChangeUserProfile("manca.spa"))
        Assert.True(asr.State)
    End Sub

    <Fact>
    Public Sub DopoLoStopIlMotoreRiavviaSoloSeNessunoParla()
        Dim asr As m_ASR = Avviato()
        Dim segno As Long = Aiuto.Segno()
        asr.activated = True
        Assert.True(Attendi(Function() asr.State))

        Motore().TTS.SpeakUp("parlo")
        ' Changing the rule while speech is under way stops recognition, which must stay stopped
        ' while the speech lasts.
        asr.ChangeRuleRAW("<riposo>", True)
        Threading.Thread.Sleep(100)
        Assert.False(asr.State)
        Assert.True(Attendi(Function() Not Motore().TTS.m_isspeaking))

        asr.Start_Asr()
        asr.ChangeAdaptation(False)
        Assert.True(Attendi(Function() asr.State))
        Dim righe As String() = Traccia(segno)
        ' Three StartASR lines are expected since the mark, and the adaptation change is traced
        ' with 0.
        Assert.Equal(3, righe.Count(Function(r) r.StartsWith("StartASR")))
        Assert.Contains("ChangeSpeakerProfileAdaptation" & vbTab & "0", righe)
    End Sub

    <Fact>
    Public Sub VolumeMicrofonoBonusEConfermaPassanoAlMotore()
        Dim asr As m_ASR = Motore().ASR
        Dim segno As Long = Aiuto.Segno()
        ' The volume reads back as set; the bonus goes to the engine as SetBonus with its text and
        ' value.
        asr.MicVolume = 37
        Assert.Equal(37, asr.MicVolume)
        Assert.Equal(VoceError.AllOK, asr.AnswerToCheck.setConfidenceBonus("123", 500))
        Assert.Contains("SetBonus" & vbTab & "123" & vbTab & "500", Traccia(segno))

        Dim conferma As m_ASR.LocationToConfirm = asr.Location
        conferma.StepToConfirm = {"primo passo", "ultimo passo"}
        conferma.checkdigit = "42"
        ' With two steps, the first two SpeakNext calls return True and the third returns False;
        ' after that, the answer checker holds checkdigit as the correct value and the bonus
        ' string, with the bonus value taken from the settings.
        conferma.NumberOfStepToConfirm = 0
        Assert.True(conferma.SpeakNext())
        Assert.True(conferma.SpeakNext())
        Assert.False(conferma.SpeakNext())
        Assert.True(asr.AnswerToCheck.initialized)
        Assert.Equal("42", asr.AnswerToCheck.CorrectValue)
        Assert.Equal("42", asr.BonusString)
        Assert.Equal(Motore().PAR.BonusValue, asr.BonusValue)
        ' Both steps are spoken, so two trace lines contain "passo"; speech is asynchronous, hence
        ' the polling.
        Assert.True(Attendi(Function() Traccia(segno).Count(Function(r) r.Contains("passo")) = 2))
    End Sub

    <Fact>
    Public Sub RegistrazioneERiconoscimentoDaiCampioni()
        Dim asr As m_ASR = Avviato()
        Dim campioni As String = Engine.FlashPath & "\campioni.wav"
        IO.File.Delete(campioni)
        Dim segno As Long = Aiuto.Segno()
        asr.StartRecord(1000, campioni, "", "", "")
        asr.StopRecord()
        Assert.True(IO.File.Exists(campioni))

        asr.Start_ASR_FromSamples(campioni)
        Assert.True(Attendi(Function() asr.State))
        asr.SeekSamples(10, 2)
        Dim righe As String() = Traccia(segno)
        ' StopASR must come at or before RecognizeFromSamples, and StartASR must follow it
        ' directly; IndexOf gives -1 for a missing line, which InRange rejects.
        Dim fermo As Integer = Array.IndexOf(righe, "StopASR")
        Dim daCampioni As Integer = Array.IndexOf(righe, "RecognizeFromSamples" & vbTab & "/vo-ce/campioni.wav")
        Assert.InRange(fermo, 0, daCampioni)
        Assert.Equal("StartASR", righe(daCampioni + 1).Split(ChrW(9))(0))
        Assert.Contains("SamplesTrackSeek" & vbTab & "10" & vbTab & "2", righe)
    End Sub
End Class
