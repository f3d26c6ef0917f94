Imports System.Diagnostics
Imports System.Net.Sockets

''' <summary>
''' An FTP server on 127.0.0.1 (Debian's pyftpdlib), on a free port, serving a temporary folder.
''' </summary>
Public Class ServerFtp
    Implements IDisposable
    ''' <summary>
    ''' Each fixture gets its own folder, named with a GUID in N form, so runs do not share files.
    ''' </summary>
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "vo-ce-ftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Indirizzo As String
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(Cartella)
        Dim porta As Integer = PortaLibera()
        ' Indirizzo is host:port, the form the FTP helpers below take as their address.
        Indirizzo = "127.0.0.1:" & porta
        ' -w gives the FTP user write access, which PutFtpFile needs.
        server = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & porta & " -d " & Cartella & " -w")
        ' Polls for up to 15 seconds until a TCP connect succeeds; a SocketException means the
        ' server is not listening yet.
        Assert.True(Attendi(Function()
                                Try
                                    Using prova As New TcpClient("127.0.0.1", porta)
                                        Return True
                                    End Using
                                Catch ex As SocketException
                                    Return False
                                End Try
                            End Function, 15000))
    End Sub

    ''' <summary>
    ''' Kills the server and waits for it to exit before deleting the folder and its files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(Cartella, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one ServerFtp for the whole class, passes it to this constructor and disposes of it
''' after the last test.
''' </summary>
Public Class FtpTests
    Implements IClassFixture(Of ServerFtp)
    Private ReadOnly ftp As ServerFtp

    Public Sub New(ByVal server As ServerFtp)
        ftp = server
    End Sub

    <Fact>
    Public Sub GetFtpFilePortaUnFileEFallisceSeManca()
        File.WriteAllText(Path.Combine(ftp.Cartella, "remoto.txt"), "contenuto")
        Dim locale As String = Engine.FlashPath & "\scaricato.txt"
        File.Delete(locale)
        Motore()
        ' User and password are passed empty; the download must land at the local path with the
        ' remote contents.
        Assert.True(VoceUtility.GetFtpFile(locale, "remoto.txt", ftp.Indirizzo, "", ""))
        Assert.Equal("contenuto", File.ReadAllText(locale))
        ' A missing remote file must return False and leave no local file behind.
        Assert.False(VoceUtility.GetFtpFile(Engine.FlashPath & "\nulla.txt", "nulla.txt", ftp.Indirizzo, "", ""))
        Assert.False(File.Exists(Engine.FlashPath & "\nulla.txt"))
    End Sub

    <Fact>
    Public Sub PutFtpFileInviaUnFileEFallisceSenzaIlLocale()
        Dim locale As String = Engine.FlashPath & "\inviato.txt"
        File.WriteAllText(locale, "su")
        Motore()
        Assert.True(VoceUtility.PutFtpFile(locale, "inviato.txt", ftp.Indirizzo, "", ""))
        Assert.Equal("su", File.ReadAllText(Path.Combine(ftp.Cartella, "inviato.txt")))
        ' A local file that does not exist must make the upload return False.
        Assert.False(VoceUtility.PutFtpFile(Engine.FlashPath & "\manca.txt", "manca.txt", ftp.Indirizzo, "", ""))
    End Sub

    <Fact>
    Public Sub ChangeGrammarPrendeDalServerLaGrammaticaEReinizializza()
        File.WriteAllText(Path.Combine(ftp.Cartella, "remota.grm"), "grammatica")
        File.Delete(Engine.FlashPath & "\remota.grm")
        Dim asr As m_ASR = Motore().ASR
        ' Pointing FTPADDR at the server lets ChangeGrammar fetch the grammar that FlashPath
        ' lacks; the Finally clears it so later tests never reach a stopped server.
        Motore().PAR.fullDupleax = False
        Motore().PAR.FTPADDR = ftp.Indirizzo
        Try
            Assert.True(Attendi(Function() asr.ActionASRAfterEnd = ActASRAfterEnd.NoAction))
            If Not asr.State Then asr.Start_Asr()
            Dim segno As Long = Aiuto.Segno()
            Assert.Equal(VoceError.AllOK, asr.ChangeGrammar("remota.grm"))
            Assert.Equal("grammatica", File.ReadAllText(Engine.FlashPath & "\remota.grm"))
            ' Reinitialisation runs after ChangeGrammar returns, so the trace is polled; it must
            ' show the recognizer uninitialised and started again.
            Assert.True(Attendi(Function() Traccia(segno).Any(Function(r) r.StartsWith("InitASRBNF"))))
            Assert.Contains("UninitASR", Traccia(segno))
        Finally
            Motore().PAR.FTPADDR = ""
        End Try
    End Sub

    <Fact>
    Public Sub LAddestramentoPrendeDalServerIlProfiloDiPartenza()
        File.WriteAllText(Path.Combine(ftp.Cartella, "partenza.spa"), "profilo")
        File.Delete(Engine.FlashPath & "\partenza.spa")
        File.WriteAllText(Engine.FlashPath & "\addestra.bnf", "")
        Dim asr As m_ASR = Motore().ASR
        Motore().PAR.FTPADDR = ftp.Indirizzo
        Try
            ' The starting profile is named without an extension and is fetched as partenza.spa
            ' before training begins.
            Assert.Equal(VoceError.AllOK, asr.Train.TrainingStartBNF(1, "partenza", "arrivo", "addestra.bnf", {"uno"}))
            Assert.Equal("profilo", File.ReadAllText(Engine.FlashPath & "\partenza.spa"))
            Assert.Equal(VoceError.AllOK, asr.Train.endTraining())
        Finally
            Motore().PAR.FTPADDR = ""
        End Try
    End Sub

    <Fact>
    Public Sub CopyAllFromIPSMCopiaTuttoTranneGrmSpaEWav()
        ' Each file is written to FlashPath and removed from VocePath, so only the copy can
        ' recreate it.
        For Each nome As String In {"copia.txt", "copia.grm", "copia.SPA", "copia.wav"}
            File.WriteAllText(Engine.FlashPath & "\" & nome, nome)
            File.Delete(Engine.VocePath & "\" & nome)
        Next
        ' The upper-case copia.SPA is left out along with .grm and .wav, while .txt is copied.
        VoceUtility.CopyAllFromIPSM(False)
        Assert.Equal("copia.txt", File.ReadAllText(Engine.VocePath & "\copia.txt"))
        Assert.False(File.Exists(Engine.VocePath & "\copia.grm"))
        Assert.False(File.Exists(Engine.VocePath & "\copia.SPA"))
        Assert.False(File.Exists(Engine.VocePath & "\copia.wav"))
    End Sub
End Class
