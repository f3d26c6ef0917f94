''' <summary>
''' Results of the library and of the speech engine; the engine returns 0 for success.
''' </summary>
Public Enum VoceError As Integer
    AllOK = 0
    VOCE_LICENSEOK_TEMP
    VOCE_LICENSEOK_LIGHT
    VOCE_TTS_EMPTY_STRING
    TTS_SentenceEnqued
    VOCE_ASR_ASRMUSTBESTOPPED
    VOCE_ASR_GRAMMARNOTEXISTS
    VOCE_ASR_BNFNOTEXISTS
    TRAINING_FILE_NOT_EXISTS
    StartTrainingBeforeEnd
    ParameterFileNotExist
    ParameterGeneralError
End Enum

Public Enum LogType As Integer
    LogData
    ErrorData
    ASRdata
    SocketDataServerToClient
    SocketDataClientToServer
    MasterLogDataASR
    MasterLogDataTTS
    MasterLogDataRegex
    Performancedata
End Enum

''' <summary>
''' What the Engine does once the speech engine reports that recognition stopped.
''' </summary>
Public Enum ActASRAfterEnd As Integer
    NoAction
    Restart
    RestartIfNoSpeaking
    ReInitialize
    ReInitialize_and_restart
    GetAudioFramSample
    ChangeAdaptation
End Enum

Friend Delegate Sub SocketChiusa(ByVal Sender As Object, ByVal e As EventArgs)
Friend Delegate Sub SocketDatiRicevuti(ByVal Sender As Object, ByVal e As DatiRicevutiEventArgs)
