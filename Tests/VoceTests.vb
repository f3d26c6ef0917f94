''' <summary>
''' Checks speech output queuing: a sentence spoken while another plays is queued, the TTSStopped
''' handler can hold the queue, and Repeat, immediate speech and stopping all are exercised. Each
''' test waits for silence first, takes a trace mark, and compares the spoken texts that Frasi pulls
''' from SpeakTTSUnicode lines.
''' </summary>
Public Class SintesiTests
    Private Function Frasi(ByVal segno As Long) As String()
        ' Substring(16) drops the 15-letter tag and its tab.
        Return (From riga In Traccia(segno) Where riga.StartsWith("SpeakTTSUnicode") Select riga.Substring(16)).ToArray()
    End Function

    Private Sub AttendiSilenzio()
        ' Silence means nothing is being spoken and nothing is queued.
        Assert.True(Attendi(Function() Not Motore().TTS.m_isspeaking AndAlso Not Motore().TTS.Accodati))
    End Sub

    <Fact>
    Public Sub LaSecondaFraseAttendeLaFineDellaPrimaConEtichetteERegoleTTS()
        Carica("VOLUME=60", "RATE=10", "TTSREGEX1=ciao---salve")
        Dim tts As m_TTS = Motore().TTS
        AttendiSilenzio()
        Dim fermate As Integer = 0
        ' Counts TTSStopped events; two spoken sentences must give two.
        Dim gestore As m_TTS.TTSStoppedEventHandler = Sub(ByRef processed As Boolean) fermate += 1
        AddHandler tts.TTSStopped, gestore
        Dim segno As Long = Aiuto.Segno()

        Assert.Equal(VoceError.AllOK, tts.SpeakUp("ciao uno"))
        ' While the first sentence plays, the next is queued and reported as TTS_SentenceEnqued;
        ' blank text gives VOCE_TTS_EMPTY_STRING and is not spoken.
        Assert.Equal(VoceError.TTS_SentenceEnqued, tts.SpeakUp("due"))
        Assert.Equal(VoceError.VOCE_TTS_EMPTY_STRING, tts.SpeakUp("  "))
        AttendiSilenzio()
        RemoveHandler tts.TTSStopped, gestore

        Dim etichette As String = ChrW(27) & "\vol=60\ " & ChrW(27) & "\rate=10\ "
        ' Each sentence gets the volume and rate tags, and the TTS rule turns ciao into salve.
        Assert.Equal({etichette & "salve uno", etichette & "due"}, Frasi(segno))
        Assert.Equal(2, fermate)
    End Sub

    <Fact>
    Public Sub UnGestoreCheTrattaLaFineTrattieneLaCoda()
        Carica("VOLUME=50")
        Dim tts As m_TTS = Motore().TTS
        AttendiSilenzio()
        ' Setting processed to True keeps the queue from advancing, so the second sentence stays
        ' queued; ClearQueue empties it for later tests.
        Dim gestore As m_TTS.TTSStoppedEventHandler = Sub(ByRef processed As Boolean) processed = True
        AddHandler tts.TTSStopped, gestore
        Dim segno As Long = Aiuto.Segno()
        tts.SpeakUp("prima")
        tts.SpeakUp("trattenuta")
        Assert.True(Attendi(Function() Not tts.m_isspeaking))
        Threading.Thread.Sleep(300)
        RemoveHandler tts.TTSStopped, gestore

        Assert.True(tts.Accodati)
        Assert.Equal(1, Frasi(segno).Length)
        tts.ClearQueue()
    End Sub

    <Fact>
    Public Sub RepeatRipeteLUltimaESpeakUPImmediatelySvuotaLaCoda()
        Carica("VOLUME=50")
        Dim tts As m_TTS = Motore().TTS
        AttendiSilenzio()
        Dim segno As Long = Aiuto.Segno()
        tts.SpeakUp("ricordami")
        ' With True, eco is still spoken, but Repeat then says ricordami again, so this sentence
        ' does not replace the one to repeat.
        tts.SpeakUp("eco", True)
        AttendiSilenzio()
        tts.Repeat()
        AttendiSilenzio()
        tts.SpeakUp("lunga")
        tts.SpeakUp("in coda")
        ' SpeakUPImmediately stops lunga, which is traced as StopSpeaking, and drops the queued in
        ' coda.
        Assert.Equal(VoceError.AllOK, tts.SpeakUPImmediately("subito", False))
        AttendiSilenzio()
        Threading.Thread.Sleep(300)

        ' The text after the last tag separator is the sentence itself.
        Dim dette As String() = (From f In Frasi(segno) Select f.Substring(f.LastIndexOf("\ ") + 2)).ToArray()
        Assert.Equal({"ricordami", "eco", "ricordami", "lunga", "subito"}, dette)
        Assert.Contains("StopSpeaking", Traccia(segno))
    End Sub

    <Fact>
    Public Sub StopAllSpeakingFermaEScartaLaCoda()
        Dim tts As m_TTS = Motore().TTS
        AttendiSilenzio()
        Dim segno As Long = Aiuto.Segno()
        tts.SpeakUp("uno")
        tts.SpeakUp("scartata")
        ' Stops the current sentence and discards the queued one, so only one sentence is spoken.
        tts.StopAllSpeaking()
        Threading.Thread.Sleep(400)
        Assert.False(tts.Accodati)
        Assert.Equal(1, Frasi(segno).Length)
    End Sub
End Class
