Imports System.IO

''' <summary>
''' Starts and joins the library: the hidden window, the settings, speech, recognition, remote
''' desktop and the EBCDIC table. What the speech engine and LogPerf post to HWND is handled here.
''' </summary>
Public Class Engine
    ''' <summary>
    ''' Posted by the speech engine when a sentence ends and when the recognition stops.
    ''' </summary>
    Public Const WM_TTS_END As Integer = &H401
    Public Const WM_ASR_STOPPED As Integer = &H402

    ''' <summary>
    ''' The folder of the settings file, grammars, dictionaries, profiles and samples.
    ''' </summary>
    Public Shared ReadOnly FlashPath As String = VoceUtility.GetIpsmNew()
    ''' <summary>
    ''' The folder that holds VOCEDLL.dll, without a trailing separator.
    ''' </summary>
    Public Shared ReadOnly VocePath As String = Path.GetDirectoryName(GetType(Engine).Assembly.Location)
    Public Shared ReadOnly LogFileName As String = VocePath & "\vo-ce.log"

    Private Shared _Instance As Engine
    Private Shared syncroot As New Object

    Public Shared ReadOnly Property Instance() As Engine
        Get
            If _Instance Is Nothing Then
                SyncLock syncroot
                    If _Instance Is Nothing Then
                        _Instance = New Engine
                    End If
                End SyncLock
            End If
            Return _Instance
        End Get
    End Property

    Private WithEvents Finestra As MsgEngine
    Public ReadOnly HWND As IntPtr
    Public ReadOnly PAR As Parameter
    Public ReadOnly TTS As m_TTS
    Public ReadOnly ASR As m_ASR
    Public ReadOnly RDP As m_RDP
    Public ReadOnly SOCKET As SocketVoce

    Private Sub New()
        Finestra = New MsgEngine
        HWND = Finestra.hwnd
        PAR = New Parameter(HWND)
        PAR.initStructureForINI()
        TTS = New m_TTS(HWND, PAR)
        ASR = New m_ASR(HWND, PAR)
        RDP = New m_RDP(HWND, PAR)
        SOCKET = New SocketVoce
    End Sub

    Private Sub Finestra_getMessage(ByVal messaggio As MyMessage) Handles Finestra.getMessage
        Select Case messaggio.msg
            Case WM_TTS_END
                TTS.SpeakEnded()
            Case WM_ASR_STOPPED
                EseguiAzioneASR()
            Case 7000 To 7101
                ' LogPerf posts 7001 plus the CPU total, 7000 when the total is out of range.
                addtolog("CPU " & (messaggio.msg - 7001) & " - Phys " & messaggio.wparam & " - Virt " & messaggio.lparam, LogType.Performancedata)
            Case 7200
                addtolog("Phys " & messaggio.wparam & " - Virt " & messaggio.lparam & " - " & LogPerf.LastMemLog, LogType.Performancedata)
        End Select
    End Sub

    Private Sub EseguiAzioneASR()
        Select Case ASR.ActionASRAfterEnd
            Case ActASRAfterEnd.Restart
                ASR.Start_Asr_RAW()
            Case ActASRAfterEnd.RestartIfNoSpeaking
                If Not TTS.m_isspeaking Then ASR.Start_Asr_RAW()
            Case ActASRAfterEnd.ReInitialize
                ASR.Reinitialize()
            Case ActASRAfterEnd.ReInitialize_and_restart
                ASR.Reinitialize()
                ASR.Start_Asr_RAW()
            Case ActASRAfterEnd.GetAudioFramSample
                ASR.Start_asr_fromsamples_raw()
            Case ActASRAfterEnd.ChangeAdaptation
                m_ASR.ChangeSpeakerProfileAdaptation(If(ASR.Adaptation, 1, 0))
                ASR.Start_Asr_RAW()
        End Select
        ASR.ActionASRAfterEnd = ActASRAfterEnd.NoAction
    End Sub
End Class
