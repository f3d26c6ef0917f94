''' <summary>
''' Checks speaker training on the shared engine: starting it from a BNF or a grammar file, feeding
''' words, ending it, and refusing when the file is missing. Each test drives asr.Train through its
''' start call, the NextWord and SetWord loop and endTraining, then reads the trace lines written
''' since a Segno mark. FTPADDR is emptied first so a missing file cannot be fetched from a server.
''' </summary>
Public Class AddestramentoTests
    <Fact>
    Public Sub UnAddestramentoBnfSalvaProfiloEDizionarioEReinizializza()
        Dim asr As m_ASR = Motore().ASR
        Motore().PAR.FTPADDR = ""
        File.WriteAllText(Engine.FlashPath & "\addestra.bnf", "")
        ' The old profile and dictionary are deleted so that the existence checks below prove
        ' endTraining wrote them.
        File.Delete(Engine.FlashPath & "\utente.spa")
        File.Delete(Engine.FlashPath & "\utente.dct")
        Dim segno As Long = Aiuto.Segno()

        Assert.Equal(VoceError.AllOK, asr.Train.TrainingStartBNF(2, "", "utente", "addestra.bnf", {"uno", "due"}))
        Assert.True(asr.Train.isTraining)
        Dim parole As New List(Of String)
        Dim parola As String = asr.Train.NextWord()
        ' NextWord returns an empty string once the list is done; with a first argument of 2 and
        ' two words, it yields each word twice.
        While parola <> ""
            parole.Add(parola)
            asr.Train.SetWord(parola)
            parola = asr.Train.NextWord()
        End While
        Assert.Equal({"uno", "due", "uno", "due"}, parole)
        Assert.Equal(VoceError.AllOK, asr.Train.endTraining())

        Assert.True(File.Exists(Engine.FlashPath & "\utente.spa"))
        Assert.True(File.Exists(Engine.FlashPath & "\utente.dct"))
        Dim righe As String() = Traccia(segno)
        ' The trace shows the file under FlashPath as /vo-ce/addestra.bnf, and there is one
        ' SetWordToTrain line for each SetWord call.
        Assert.Equal("StartTrainingBNF" & vbTab & vbTab & "/vo-ce/addestra.bnf", righe(0))
        Assert.Equal(4, righe.Count(Function(r) r.StartsWith("SetWordToTrain")))
        ' IndexOf gives -1 when StopTraining is absent, so fine > 0 also requires that line; a BNF
        ' reinitialisation must follow it.
        Dim fine As Integer = Array.IndexOf(righe, "StopTraining")
        Assert.True(fine > 0 AndAlso righe.Skip(fine).Any(Function(r) r.StartsWith("InitASRBNF")))
    End Sub

    <Fact>
    Public Sub DuranteLAddestramentoSuGrammaticaReinitializeUsaLaGrammatica()
        Dim asr As m_ASR = Motore().ASR
        Motore().PAR.FTPADDR = ""
        File.WriteAllText(Engine.FlashPath & "\addestra.grm", "")
        ' Waits out any restart still pending from an earlier test, then stops recognition before
        ' training starts.
        Assert.True(Attendi(Function() asr.ActionASRAfterEnd = ActASRAfterEnd.NoAction))
        If asr.State Then asr.Stop_ASR()
        Assert.True(Attendi(Function() Not asr.State))
        Assert.Equal(VoceError.AllOK, asr.Train.TrainingStart(1, "", "utente.spa", "addestra.grm", {"uno"}))
        ' The mark is taken after TrainingStart, so only the reinitialisation and end lines are
        ' checked; they must name InitASR with the grammar, not InitASRBNF.
        Dim segno As Long = Aiuto.Segno()
        Assert.Equal(VoceError.AllOK, asr.Reinitialize())
        asr.Train.endTraining()
        Assert.Contains(Traccia(segno), Function(r) r.StartsWith("InitASR" & vbTab) AndAlso r.Contains("/vo-ce/addestra.grm"))
    End Sub

    <Fact>
    Public Sub SenzaIlBnfNeFtpLAddestramentoNonParte()
        Dim asr As m_ASR = Motore().ASR
        Motore().PAR.FTPADDR = ""
        Assert.Equal(VoceError.TRAINING_FILE_NOT_EXISTS, asr.Train.TrainingStartBNF(1, "", "utente", "manca.bnf", {"uno"}))
        Assert.False(asr.Train.isTraining)
        Assert.Equal(VoceError.StartTrainingBeforeEnd, asr.Train.endTraining())
    End Sub
End Class
