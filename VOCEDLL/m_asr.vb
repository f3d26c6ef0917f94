Imports System.Threading
Imports System.IO

''' <summary>
''' One instance owns a single engine handle (m_hwnd); every native call that takes hMem is given
''' that same handle, so all methods here act on one recognizer.
''' </summary>
Public Class m_ASR           ' 'declares method to start the asr

    ''' <summary>
    ''' Starts True; the activated setter compares against it to choose between a fresh start and a
    ''' stop-and-restart.
    ''' </summary>
    Private m_activated As Boolean = True
    Private m_waitforanswer As Boolean = False
    Private m_ismuting As Boolean = False
    Private m_waitforConfirmation As Boolean = False
    Private m_hwnd As IntPtr
    Private m_par As Parameter
    Private m_actualgrm As String
    Private m_actualbnf As String
    Private m_actualdct As String
    Private m_usebnf As Boolean = True
    Private m_actualspa As String
    ''' <summary>
    ''' Defaults to "&lt;start&gt;", the same rule that ChangeGrammarRAW and ChangeBNFRAW fall back
    ''' to whenever the grammar or BNF is swapped.
    ''' </summary>
    Private m_actualrule As String = "<start>"
    Private m_actualregex As String
    Private m_maxword As Integer
    Private m_WaitForReboot As Boolean = False
    Friend WordToBeConfirmed As String

    ''' <summary>
    ''' Follow-up requested before StopASR is called; it is written by the activated setter,
    ''' Stop_ASR(action), ChangeRuleRAW, ChangeAdaptation and each Change*RAW method, and a later
    ''' write replaces an earlier one.
    ''' </summary>
    Friend ActionASRAfterEnd As ActASRAfterEnd

    Public AnswerToCheck As CheckAnswer
    Public Location As LocationToConfirm    'instance for confirmation
    Public BonusValue As Integer
    Public BonusString As String = ""

    Public Adaptation As Boolean = True

    Private m_samplefilename As String

    ''' <summary>
    ''' Two initialization entry points: InitASR takes a compiled grammar file, InitASRBNF takes a
    ''' BNF plus a dictionary and extra options; strings cross as ANSI pointers built by
    ''' VoceUtility.StrToPtr.
    ''' </summary>
    Private Declare Function InitASR Lib "vo-ce.dll" Alias "InitASR" (ByVal hMem As IntPtr, ByVal DatName As StringPtrAnsi, ByVal Grammar As StringPtrAnsi, ByVal UserProfile As StringPtrAnsi, ByVal Rule As StringPtrAnsi, ByVal MaxWord As Int32) As Int32
    Private Declare Function InitASRBNF Lib "vo-ce.dll" Alias "InitASRBNF" (ByVal hMem As IntPtr, ByVal DatName As StringPtrAnsi, ByVal BNF As StringPtrAnsi, ByVal Dictionary As StringPtrAnsi, ByVal UserProfile As StringPtrAnsi, ByVal Rule As StringPtrAnsi, ByVal MaxWord As Int32, ByVal EnableBackBuffer As Integer, ByVal priority As Integer, ByVal StopProfile As Int32) As Int32


    Private Declare Function UninitASR Lib "vo-ce.dll" Alias "UninitASR" (ByVal hMem As IntPtr) As Int32
    ''' <summary>
    ''' Starting also names the rule to activate, so the rule held in m_actualrule takes effect at
    ''' every start.
    ''' </summary>
    Private Declare Function StartASR Lib "vo-ce.dll" Alias "StartASR" (ByVal hMem As IntPtr, ByVal NewRule As StringPtrAnsi, ByVal Priority As Int32, ByVal Quantum As Int32, ByVal NUMOFBUFFER As Int32) As Int32
    Private Declare Function StopASR Lib "vo-ce.dll" Alias "StopASR" (ByVal hMem As IntPtr) As Int32
    Private Declare Function GetASRState Lib "vo-ce.dll" Alias "GetASRState" (ByVal hMem As IntPtr) As Int32

    Private Declare Function StartTraining Lib "vo-ce.dll" Alias "StartTraining" (ByVal oldProfile As StringPtrAnsi, ByVal UsedGrm As StringPtrAnsi) As Integer

    Private Declare Function StartTrainingBNF Lib "vo-ce.dll" Alias "StartTrainingBNF" (ByVal oldProfile As StringPtrAnsi, ByVal UsedGrm As StringPtrAnsi) As Integer

    Private Declare Function ChangeRuleASR Lib "vo-ce.dll" Alias "ChangeRuleASR" (ByVal hMem As IntPtr, ByVal Rule As StringPtrAnsi) As Int32

    Private Declare Function SetBonus Lib "vo-ce.dll" Alias "SetBonus" (ByVal numero As StringPtrAnsi, ByVal bonus As Integer) As Int32

    Public Declare Function GetParams Lib "vo-ce.dll" Alias "GetParams" () As Int32

    Private Declare Function StopTraining Lib "vo-ce.dll" Alias "StopTraining" () As Int32

    Private Declare Function SaveSpa Lib "vo-ce.dll" Alias "SaveSpa" (ByVal SpaName As StringPtrAnsi) As Int32

    Private Declare Function SaveDct Lib "vo-ce.dll" Alias "SaveDct" (ByVal DctName As StringPtrAnsi) As Int32

    Private Declare Function SetWordToTrain Lib "vo-ce.dll" Alias "SetWordToTrain" (ByVal WordToTrain As StringPtrAnsi) As Int32

    ''' <summary>
    ''' Takes a numeric parameter id; InitializeRAW pushes ids 1 to 10 from Parameter before
    ''' initializing the engine.
    ''' </summary>
    Public Declare Function SetASRParam Lib "vo-ce.dll" Alias "SetASRParam" (ByVal id As Int32, ByVal value As Int32) As Int32

    Private Declare Function GetVolumeMic Lib "vo-ce.dll" Alias "GetVolumeMic" (ByVal hMem As IntPtr) As Int32
    Private Declare Function SetVolumeMic Lib "vo-ce.dll" Alias "SetVolumeMic" (ByVal hMem As IntPtr, ByVal NewVolume As Int32) As Int32


    ''' <summary>
    ''' Recording, sample playback and amplification are process-wide calls with no handle argument.
    ''' </summary>
    Private Declare Function StartRecording Lib "vo-ce.dll" Alias "StartRecording" (ByVal size As IntPtr, ByVal path As StringPtrAnsi) As Int32
    Private Declare Function StopRecording Lib "vo-ce.dll" Alias "StopRecording" () As Int32
    Private Declare Function RecognizeFromSamples Lib "vo-ce.dll" Alias "RecognizeFromSamples" (ByVal path As StringPtrAnsi) As Int32
    Private Declare Function SamplesTrackSeek Lib "vo-ce.dll" Alias "SamplesTrackSeek" (ByVal seek As Int32, ByVal ampli As Int32) As Int32
    Public Declare Function ChangeAmpli Lib "vo-ce.dll" Alias "ChangeAmpli" (ByVal ampli As Int32) As Int32
    Public Declare Function ChangeSpeakerProfileAdaptation Lib "vo-ce.dll" Alias "ChangeSpeakerProfileAdaptation" (ByVal newstate As Int32) As Int32


    ''' <summary>
    ''' Re-raised from Train.BeforeUploadSpa; a handler that sets processed to True stops
    ''' endTraining from uploading the profile and dictionary by FTP.
    ''' </summary>
    Public Event BeforeUploadSPA(ByRef processed As Boolean)


    Public Property ActualRule() As String
        Get
            Return m_actualrule
        End Get
        Set(ByVal Value As String)
            m_actualrule = Value
        End Set
    End Property
    Public Property SampleFileName() As String
        Get
            Return m_samplefilename
        End Get
        Set(ByVal Value As String)
            m_samplefilename = Value
        End Set
    End Property
    Public Property Actualregex() As String
        Get
            Return m_actualregex
        End Get
        Set(ByVal Value As String)
            m_actualregex = Value
        End Set
    End Property
    Public Property waitforConfirmation() As Boolean
        Get
            Return m_waitforConfirmation
        End Get
        Set(ByVal Value As Boolean)
            m_waitforConfirmation = Value
        End Set
    End Property
    Public Property waitforanswer() As Boolean
        Get
            Return m_waitforanswer
        End Get
        Set(ByVal Value As Boolean)
            m_waitforanswer = Value
        End Set
    End Property
    Public Property WaitForReboot() As Boolean
        Get
            Return m_WaitForReboot
        End Get
        Set(ByVal Value As Boolean)
            m_WaitForReboot = Value
        End Set
    End Property
    Public Property ismuting() As Boolean
        Get
            Return m_ismuting
        End Get
        Set(ByVal Value As Boolean)
            m_ismuting = Value
        End Set
    End Property

    ''' <summary>
    ''' True for any nonzero engine state; destroy, Reinitialize, Start_Asr and
    ''' Start_ASR_FromSamples all act only when this state is zero.
    ''' </summary>
    Public ReadOnly Property State() As Boolean
        Get
            If GetASRState(m_hwnd) = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting this property does more than store a flag: it starts or stops the engine.
    ''' </summary>
    Public Property activated() As Boolean
        Get
            Return m_activated
        End Get

        Set(ByVal Value As Boolean)
            ' Three cases: True while inactive sets the flag and starts at once; True while
            ' already active records Restart and stops, so the engine is cycled rather than
            ' started twice; False clears the flag and stops.
            If Value Then
                If Not m_activated Then
                    m_activated = Value
                    Start_Asr_RAW()
                Else
                    ActionASRAfterEnd = ActASRAfterEnd.Restart
                    StopASR(m_hwnd)
                End If
            Else
                m_activated = Value
                StopASR(m_hwnd)

            End If
        End Set
    End Property

    Private mvoc As String = ""
    ''' <summary>
    ''' Holds the alternatives from the last regex given to vocabulary, including any that were
    ''' filtered out.
    ''' </summary>
    Dim vectVoc() As String
    ''' <summary>
    ''' Derives a readable word list from a regex alternation; the getter returns the list built by
    ''' the last set.
    ''' </summary>
    Public Property vocabulary() As String
        Get
            Return mvoc
        End Get
        Set(ByVal Value As String)
            ' Estrae da ogni riga tutto il vocabolario
            Try
                Dim tmpvoc As String = ""
                Dim match As String
                ' Rimuove ancore e caratteri speciali
                tmpvoc = Replace(Value, "\A", "")
                tmpvoc = Replace(tmpvoc, "\z", "")
                vectVoc = tmpvoc.Split("|")
                mvoc = ""
                For Each match In vectVoc
                    If InStr(match, "\d") = 0 Then
                        mvoc = mvoc + match + " . "
                    Else
                    End If
                Next
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Saved values for the swap pairs: each Swap* stores the current value and sets its flag, and
    ''' each ReSwap* restores the value only while the flag is set, then clears it; a second swap
    ''' before restoring overwrites the saved value, so only one level can be undone.
    ''' </summary>
    Private m_swaprule As String = ""
    Private m_swapgrm As String = ""
    Private m_swapbnf As String = ""
    Private swappedRule As Boolean = False

    Private m_swapregex As String = ""
    Private swappedRegex As Boolean = False

    Private swappedBnf As Boolean = False
    Private swappedGrm As Boolean = False
    ''' <summary>
    ''' Creates the confirmation helpers and a Training object that gets this instance and the same
    ''' Parameter, so training can later call Initialize and activated on this recognizer.
    ''' </summary>
    Protected Friend Sub New(ByVal hwnd As IntPtr, ByRef par As Parameter)
        m_hwnd = hwnd
        m_par = par
        AnswerToCheck = New CheckAnswer
        Location = New LocationToConfirm
        Train = New Training(Me, m_par)

    End Sub
    ''' <summary>
    ''' WithEvents lets Train_BeforeUploadSpa below forward the training object's upload event.
    ''' </summary>
    Public WithEvents Train As VOCEDLL.m_ASR.Training

    ''' <summary>
    ''' Filled in by StartRecord along with the recording path, for callers that later need the
    ''' recording's FTP details.
    ''' </summary>
    Public SampleRecftpaddr As String
    Public SampleRecftpusr As String
    Public Samplerecftppwd As String
    Public SampleRecPath As String
    Public isRecording As Boolean = False
    ''' <summary>
    ''' Sets isRecording and stores the path and FTP details before the native StartRecording call;
    ''' the native integer result is returned as a VoceError.
    ''' </summary>
    Public Function StartRecord(ByVal size As Integer, ByVal path As String, ByVal ftpaddress As String, ByVal ftpuser As String, ByVal ftppwd As String) As VoceError   ' 'function to start recording
        VoceUtility.addtolog("Sample File Record  Start ", LogType.LogData)
        isRecording = True
        SampleRecftpaddr = ftpaddress
        SampleRecftpusr = ftpuser
        Samplerecftppwd = ftppwd
        SampleRecPath = path
        Return StartRecording(size, VoceUtility.StrToPtr(path))
    End Function
    ''' <summary>
    ''' Returns the native StopRecording result; isRecording and the stored FTP details are left as
    ''' they are.
    ''' </summary>
    Public Function StopRecord() As VoceError  'function to stop recording

        Dim risToStop As VoceError

        risToStop = StopRecording()
        Return risToStop
    End Function

    ''' <summary>
    ''' Saves the current rule before ChangeRule replaces it, and sets the flag whatever ChangeRule
    ''' returns.
    ''' </summary>
    Public Sub SwapRule(ByVal Newrule As String)
        m_swaprule = m_actualrule
        Me.ChangeRule(Newrule)
        swappedRule = True
    End Sub
    Public Sub ReSwapRule()
        If swappedRule Then
            Me.ChangeRule(m_swaprule)
            swappedRule = False
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag only when ChangeGrammar returns AllOK, so a failed swap leaves ReSwapGrm doing
    ''' nothing, though m_swapgrm has already been overwritten.
    ''' </summary>
    Public Sub SwapGrm(ByVal NewGrm As String)
        m_swapgrm = m_actualgrm
        If Me.ChangeGrammar(NewGrm) = VoceError.AllOK Then
            swappedGrm = True
        End If
    End Sub

    ''' <summary>
    ''' Restores through ChangeGrammar, which means another stop and re-initialization.
    ''' </summary>
    Public Sub ReSwapGrm()
        If swappedGrm Then
            Me.ChangeGrammar(m_swapgrm)
            swappedGrm = False
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as SwapGrm, for the BNF file.
    ''' </summary>
    Public Sub SwapBnf(ByVal NewBnf As String)
        m_swapbnf = m_actualbnf
        If Me.ChangeBNF(NewBnf) = VoceError.AllOK Then
            swappedBnf = True
        End If
    End Sub

    ''' <summary>
    ''' Restores through ChangeBNF, which stops the engine again and queues another
    ''' re-initialization.
    ''' </summary>
    Public Sub ReSwapBnf()
        If swappedBnf Then
            Me.ChangeBNF(m_swapbnf)
            swappedBnf = False
        End If
    End Sub
    ' Start functions for ASR --------------------------------------------------------------------------
    Public Function InitializeRAW(ByVal DatName As String, ByVal GrmName As String, ByVal Profile As String, ByVal ActiveRule As String, ByVal MAXWORD As Int32) As VoceError      'initialize asr
        ' Grammar-file variant: it stores every argument in the fields so Reinitialize can repeat
        ' the call, and clears the BNF and dictionary paths.
        m_actualgrm = GrmName
        m_actualspa = Profile
        m_actualrule = ActiveRule
        m_actualbnf = ""
        m_actualdct = ""
        m_maxword = MAXWORD
        ' A Parameter value of exactly 99999 skips the call, leaving that engine parameter at
        ' whatever the native side already holds; each other value is pushed with a fixed id from
        ' 1 to 10 before InitASR runs.
        If m_par.voceLH_CTX_PARAM_ACCURACY <> 99999 Then
            SetASRParam(1, m_par.voceLH_CTX_PARAM_ACCURACY)
        End If
        If m_par.voceLH_CTX_PARAM_MAXNBEST_SECONDPASS <> 99999 Then
            SetASRParam(2, m_par.voceLH_CTX_PARAM_MAXNBEST_SECONDPASS)
        End If
        If m_par.voceLH_CTX_PARAM_TSILENCE <> 99999 Then
            SetASRParam(3, m_par.voceLH_CTX_PARAM_TSILENCE)
        End If

        If m_par.voceLH_CTX_PARAM_TSILENCE_FX <> 99999 Then
            SetASRParam(4, m_par.voceLH_CTX_PARAM_TSILENCE_FX)
        End If
        If m_par.voceLH_FX_PARAM_ABSOLUTE_THRESHOLD <> 99999 Then
            SetASRParam(5, m_par.voceLH_FX_PARAM_ABSOLUTE_THRESHOLD)
        End If
        If m_par.voceLH_FX_PARAM_FARTALK <> 99999 Then
            SetASRParam(6, m_par.voceLH_FX_PARAM_FARTALK)
        End If
        If m_par.voceLH_REC_PARAM_GARBAGE <> 99999 Then
            SetASRParam(7, m_par.voceLH_REC_PARAM_GARBAGE)
        End If
        If m_par.voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX <> 99999 Then
            SetASRParam(8, m_par.voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX)
        End If
        If m_par.voceLH_FX_PARAM_MINSPEECH <> 99999 Then
            SetASRParam(9, m_par.voceLH_FX_PARAM_MINSPEECH)
        End If
        If m_par.voceLH_CTX_PARAM_MAXNBEST <> 99999 Then
            SetASRParam(10, m_par.voceLH_CTX_PARAM_MAXNBEST)
        End If

        ' The rule passed here becomes the active rule right after initialization; the native
        ' integer result becomes the VoceError returned.
        InitializeRAW = InitASR(m_hwnd, VoceUtility.StrToPtr(DatName), VoceUtility.StrToPtr(m_actualgrm), VoceUtility.StrToPtr(m_actualspa), VoceUtility.StrToPtr(m_actualrule), m_maxword)

    End Function
    ''' <summary>
    ''' BNF variant: it clears the grammar path and stores the BNF, dictionary, profile, rule and
    ''' word limit, then pushes the same ten engine parameters as the grammar variant.
    ''' </summary>
    Public Function InitializeRAW(ByVal DatName As String, ByVal BnfName As String, ByVal DctName As String, ByVal Profile As String, ByVal ActiveRule As String, ByVal MAXWORD As Int32) As VoceError      'initialize asr
        m_actualgrm = ""
        m_actualbnf = BnfName
        m_actualdct = DctName
        m_actualspa = Profile
        m_actualrule = ActiveRule
        m_maxword = MAXWORD
        If m_par.voceLH_CTX_PARAM_ACCURACY <> 99999 Then
            SetASRParam(1, m_par.voceLH_CTX_PARAM_ACCURACY)
        End If
        If m_par.voceLH_CTX_PARAM_MAXNBEST_SECONDPASS <> 99999 Then
            SetASRParam(2, m_par.voceLH_CTX_PARAM_MAXNBEST_SECONDPASS)
        End If
        If m_par.voceLH_CTX_PARAM_TSILENCE <> 99999 Then
            SetASRParam(3, m_par.voceLH_CTX_PARAM_TSILENCE)
        End If

        If m_par.voceLH_CTX_PARAM_TSILENCE_FX <> 99999 Then
            SetASRParam(4, m_par.voceLH_CTX_PARAM_TSILENCE_FX)
        End If
        If m_par.voceLH_FX_PARAM_ABSOLUTE_THRESHOLD <> 99999 Then
            SetASRParam(5, m_par.voceLH_FX_PARAM_ABSOLUTE_THRESHOLD)
        End If
        If m_par.voceLH_FX_PARAM_FARTALK <> 99999 Then
            SetASRParam(6, m_par.voceLH_FX_PARAM_FARTALK)
        End If
        If m_par.voceLH_REC_PARAM_GARBAGE <> 99999 Then
            SetASRParam(7, m_par.voceLH_REC_PARAM_GARBAGE)
        End If
        If m_par.voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX <> 99999 Then
            SetASRParam(8, m_par.voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX)
        End If
        If m_par.voceLH_FX_PARAM_MINSPEECH <> 99999 Then
            SetASRParam(9, m_par.voceLH_FX_PARAM_MINSPEECH)
        End If
        If m_par.voceLH_CTX_PARAM_MAXNBEST <> 99999 Then
            SetASRParam(10, m_par.voceLH_CTX_PARAM_MAXNBEST)
        End If
        ' The native call wants an integer, so the Boolean option is turned into 1 or 0.
        Dim backBuffer As Integer
        If m_par.EnableBackBuffer Then
            backBuffer = 1
        Else
            backBuffer = 0
        End If
        ' Besides the paths, this overload passes the back buffer flag, the priority and
        ' StopProfile from Parameter.
        InitializeRAW = InitASRBNF(m_hwnd, VoceUtility.StrToPtr(DatName), VoceUtility.StrToPtr(m_actualbnf), VoceUtility.StrToPtr(m_actualdct), VoceUtility.StrToPtr(m_actualspa), VoceUtility.StrToPtr(m_actualrule), m_maxword, backBuffer, m_par.PriorityValue, m_par.StopProfile)
    End Function
    ''' <summary>
    ''' Builds full paths under Engine.FlashPath from the names in Parameter, applies the starting
    ''' regex and rule, then initializes in BNF or grammar mode according to UseBNF.
    ''' </summary>
    Public Function Initialize() As VoceError      'initialize asr
        Dim risInit As VoceError

        m_actualgrm = Engine.FlashPath + "\" + m_par.GrmName
        ' Profile and dictionary paths stay empty when no name is configured, while the grammar
        ' and BNF paths always get the FlashPath prefix.
        If m_par.SpaName <> "" Then
            m_actualspa = Engine.FlashPath + "\" + m_par.SpaName
        Else
            m_actualspa = ""
        End If
        If m_par.dctname <> "" Then
            m_actualdct = Engine.FlashPath + "\" + m_par.dctname
        Else
            m_actualdct = ""
        End If
        m_actualbnf = Engine.FlashPath + "\" + m_par.bnfname

        ' ChangeRegex makes no native call here; it only sets the regex and vocabulary fields.
        If m_par.StartingRegex <> "" Then
            ChangeRegex(m_par.StartingRegex)
        End If

        ' Each path through ChangeRule leaves m_actualrule set, and the InitializeRAW call below
        ' passes it as the rule to activate.
        If m_par.StartingRule <> "" Then
            ChangeRule(m_par.StartingRule)
        End If
        m_maxword = m_par.MaxWord

        m_usebnf = m_par.UseBNF

        ' m_usebnf is also read by Reinitialize, so the mode chosen here holds for every later
        ' re-initialization.
        If m_usebnf Then
            risInit = InitializeRAW(m_par.DatFile, m_actualbnf, m_actualdct, m_actualspa, m_actualrule, m_maxword)
        Else
            risInit = InitializeRAW(m_par.DatFile, m_actualgrm, m_actualspa, m_actualrule, m_maxword)
        End If

        Dim s As String = "DLL - Initialize " + risInit.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Initialize = risInit
    End Function
    ''' <summary>
    ''' Frees the native engine for m_hwnd without checking its state first, unlike destroy and
    ''' Reinitialize.
    ''' </summary>
    Public Function UnInitialize() As VoceError      'uninitialize asr
        Dim s As String
        Dim risUninit As VoceError

        risUninit = UninitASR(m_hwnd)
        s = "DLL - UnInitialize " + risUninit.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        UnInitialize = risUninit

    End Function

    ''' <summary>
    ''' Starts with no state check and leaves m_activated alone; the activated setter and the sample
    ''' path call this directly, and Start_Asr wraps it with the check.
    ''' </summary>
    Public Function Start_Asr_RAW() As VoceError       'start the asr and returns state of asr
        Dim risStart As VoceError
        Dim ptr_actualrule As StringPtrAnsi
        Dim s As String
        s = "DLL - Start_ASRRaw "
        VoceUtility.addtolog(s, LogType.LogData)

        ptr_actualrule = VoceUtility.StrToPtr(m_actualrule)
        risStart = StartASR(m_hwnd, ptr_actualrule, m_par.PriorityValue, m_par.QuantumValue, m_par.NUMOFBUFFER)
        ' The ANSI rule pointer is freed only after StartASR returns.
        ptr_actualrule.Free()
        Return risStart

    End Function
    ''' <summary>
    ''' Refuses with VOCE_ASR_ASRMUSTBESTOPPED unless the engine state is zero, so an engine is
    ''' never started twice here.
    ''' </summary>
    Public Function Start_Asr() As VoceError       'start the asr and returns state of asr
        Dim risStart As VoceError
        Dim s As String

        If GetASRState(m_hwnd) = 0 Then
            risStart = Start_Asr_RAW()
            ' The field is written directly because going through the activated setter would start
            ' the engine a second time.
            m_activated = True
        Else
            risStart = VoceError.VOCE_ASR_ASRMUSTBESTOPPED
        End If


        s = "DLL - Start_ASR " + risStart.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risStart

    End Function
    ''' <summary>
    ''' If the engine is running, it only stops it with GetAudioFramSample as the follow-up and
    ''' returns; the sample start happens here only when the engine was already stopped.
    ''' </summary>
    Public Function Start_ASR_FromSamples(ByVal samplefile As String) As VoceError       'start the asr and returns state of asr
        SampleFileName = samplefile

        If GetASRState(m_hwnd) <> 0 Then
            Stop_ASR(ActASRAfterEnd.GetAudioFramSample)
            Exit Function
        End If
        Start_asr_fromsamples_raw()
    End Function
    ''' <summary>
    ''' Points the native side at SampleFileName, then starts with the current rule and without a
    ''' state check.
    ''' </summary>
    Friend Sub Start_asr_fromsamples_raw()
        RecognizeFromSamples(VoceUtility.StrToPtr(SampleFileName))
        Start_Asr_RAW()
    End Sub
    ''' <summary>
    ''' Seek position and amplification go straight to the native sample track.
    ''' </summary>
    Public Sub SeekSamples(ByVal seek As Integer, ByVal ampli As Integer)
        SamplesTrackSeek(seek, ampli)
    End Sub
    ''' <summary>
    ''' Stops with no logging and no change to m_activated.
    ''' </summary>
    Public Function Stop_ASR_RAW() As VoceError        'stop the asr
        Dim risStop As VoceError

        risStop = StopASR(m_hwnd)
        Return risStop
    End Function
    ''' <summary>
    ''' After the stop, setting activated to False goes through the property setter, which clears
    ''' m_activated and calls StopASR a second time.
    ''' </summary>
    Public Function Stop_ASR() As VoceError        'stop the asr
        Dim risStop As VoceError
        Dim s As String

        risStop = Stop_ASR_RAW()
        activated = False
        s = "DLL - Stop_ASR " + risStop.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risStop

    End Function
    ''' <summary>
    ''' Records the follow-up first; the activated setter that Stop_ASR reaches on its False branch
    ''' does not touch ActionASRAfterEnd, so the recorded action remains.
    ''' </summary>
    Public Function Stop_ASR(ByVal action As ActASRAfterEnd) As VoceError
        Me.ActionASRAfterEnd = action
        Return Stop_ASR()
    End Function

    ''' <summary>
    ''' With RULETOREGEX set, the name is looked up in the regex list first; otherwise it is applied
    ''' as a plain engine rule without a restart request.
    ''' </summary>
    Public Function ChangeRule(ByVal NewRule As String) As VoceError        'change rule on asr
        Dim risChange As VoceError
        Dim s As String
        If m_par.RULETOREGEX Then
            risChange = ChangeRegexFromList(NewRule)
        Else
            risChange = ChangeRuleRAW(NewRule, False)
        End If

        s = "DLL - ChangeRule (" + NewRule + ") " + risChange.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risChange

    End Function
    ''' <summary>
    ''' Resolves a name against m_par.RegularyExpressions and decides whether to change the engine
    ''' rule, the regex, or both.
    ''' </summary>
    Public Function ChangeRegexFromList(ByVal regexname As String) As VoceError
        Dim risChange As VoceError
        Dim doRegexChange As Boolean = False
        Dim doRuleChange As Boolean = False
        Dim newrule As String = ""
        ' Nothing and "" both count as empty here, so both take the logging-only branch at the
        ' end.
        If regexname IsNot Nothing And regexname <> "" Then
            Dim rgx As Regex = m_par.RegularyExpressions.Check(regexname)
            ' Three outcomes: no entry means the name is a plain rule and the regex is cleared; an
            ' entry with ActiveBoth switches to the entry's rule and its regex; an entry without
            ' ActiveBoth applies only its regex and resets m_actualrule to StartingRule.
            If rgx Is Nothing Then
                newrule = regexname
                doRuleChange = True
                doRegexChange = False
            Else
                doRegexChange = True
                If rgx.ActiveBoth Then
                    doRuleChange = True
                    newrule = rgx.rule
                End If
            End If

            If doRuleChange Then
                Dim ruleString As String = newrule + " - Change Rule from Regex"
                VoceUtility.addtolog(ruleString, LogType.LogData)
                m_actualregex = ""
                risChange = ChangeRuleRAW(newrule, False)
                m_actualrule = newrule
            Else
                m_actualrule = m_par.StartingRule
            End If
            ' When a regex is applied, the returned result is ChangeRegex's result and replaces
            ' any result from ChangeRuleRAW.
            If doRegexChange Then
                risChange = ChangeRegex(rgx.regex)

            End If
            Dim s As String = "DLL - ChangeRegexFromList (" + regexname + ") " + risChange.ToString
            VoceUtility.addtolog(s, LogType.LogData)
        Else
            Dim s As String = "DLL - Empty Regex/Rule"
            VoceUtility.addtolog(s, LogType.LogData)
        End If
        Return risChange

    End Function

    ''' <summary>
    ''' Purely local: it rebuilds vocabulary from the plain regex, stores Actualregex, and always
    ''' returns AllOK.
    ''' </summary>
    Public Function ChangeRegex(ByVal NewRegex As String) As VoceError
        vocabulary = NewRegex
        Dim risChange As VoceError
        Dim s As String

        Actualregex = NewRegex
        ' The special list is appended only to Actualregex; vocabulary has already been derived
        ' from the regex without it.
        If m_par.regexaddspecial Then
            Actualregex = Actualregex + m_par.ListRegexSpecial
        End If

        risChange = VoceError.AllOK
        s = "DLL - ChangeRegex (" + NewRegex + ") "
        VoceUtility.addtolog(s, LogType.MasterLogDataRegex)
        Return risChange
    End Function

    ''' <summary>
    ''' Full-duplex engines switch rules live through ChangeRuleASR; otherwise the rule is only
    ''' stored, the follow-up is recorded, and the engine is stopped, so the new rule applies at the
    ''' next StartASR.
    ''' </summary>
    Public Function ChangeRuleRAW(ByVal NewRule As String, ByVal restart As Boolean) As VoceError
        Dim ptr_ActualRule As StringPtrAnsi
        Dim risChange As VoceError

        If m_par.fullDupleax Then
            m_actualrule = NewRule
            ptr_ActualRule = VoceUtility.StrToPtr(m_actualrule)
            risChange = ChangeRuleASR(m_hwnd, ptr_ActualRule)
            ptr_ActualRule.Free()
        Else
            ' restart picks RestartIfNoSpeaking as the follow-up, while False records NoAction.
            If restart Then
                ActionASRAfterEnd = ActASRAfterEnd.RestartIfNoSpeaking
            Else
                ActionASRAfterEnd = ActASRAfterEnd.NoAction
            End If
            m_actualrule = NewRule
            risChange = StopASR(m_hwnd)
        End If
        Return risChange
    End Function
    ''' <summary>
    ''' Stores the flag and stops with the ChangeAdaptation follow-up; no native adaptation call
    ''' happens in this method.
    ''' </summary>
    Public Function ChangeAdaptation(ByVal stato As Boolean)
        Me.Adaptation = stato
        ActionASRAfterEnd = VOCEDLL.ActASRAfterEnd.ChangeAdaptation
        Return StopASR(m_hwnd)
    End Function
    ''' <summary>
    ''' Resolves the grammar path, fetches it by FTP when it is missing locally and an FTP address
    ''' is configured, then hands it to ChangeGrammarRAW.
    ''' </summary>
    Public Function ChangeGrammar(ByVal NewGrammar As String) As VoceError           'change grammar on asr
        Dim risChange As VoceError
        Dim s As String
        Dim file_exists As Boolean

        Dim rgrammar As String
        ' Example: with FlashPath "\Flash", "menu.grm" becomes "\Flash\menu.grm", while
        ' "\Flash\menu.grm" is kept as it is; the prefix test is a case-sensitive comparison of
        ' the leading characters.
        If Left(NewGrammar, Engine.FlashPath.Length) <> Engine.FlashPath Then
            rgrammar = Engine.FlashPath + "\" + NewGrammar
        Else
            rgrammar = NewGrammar
        End If
        file_exists = File.Exists(rgrammar)

        If Not file_exists Then
            If m_par.FTPADDR <> "" Then
                ' The download targets the resolved full path, and its Boolean result decides
                ' between AllOK and VOCE_ASR_GRAMMARNOTEXISTS.
                file_exists = VoceUtility.GetFtpFile(rgrammar, NewGrammar, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                If file_exists Then
                    risChange = VoceError.AllOK
                Else
                    risChange = VoceError.VOCE_ASR_GRAMMARNOTEXISTS
                End If
            Else
                risChange = VoceError.VOCE_ASR_GRAMMARNOTEXISTS
            End If
        End If

        If (risChange = VoceError.AllOK) Then
            risChange = ChangeGrammarRAW(rgrammar, False)
        End If
        s = "DLL - ChangeGrammar " + risChange.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risChange

    End Function
    ''' <summary>
    ''' A restart request or a full-duplex engine records ReInitialize_and_restart; a half-duplex
    ''' engine without restart records ReInitialize only.
    ''' </summary>
    Public Function ChangeGrammarRAW(ByVal NewGrammar As String, ByVal restart As Boolean) As VoceError           'change grammar on asr
        Dim risChange As VoceError

        If restart Then
            ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
        Else
            If Not m_par.fullDupleax Then
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize
            Else
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
            End If
        End If
        m_actualgrm = NewGrammar
        ' The rule goes back to "<start>", so any custom rule has to be applied again after the
        ' grammar changes.
        m_actualrule = "<start>"

        ' The new grammar takes effect only when Reinitialize runs on the stopped engine; this
        ' method returns only the stop result.
        risChange = StopASR(m_hwnd)
        Return risChange
    End Function
    ''' <summary>
    ''' Same resolution and FTP fallback as ChangeGrammar, but for the BNF file and with the BNF
    ''' error code.
    ''' </summary>
    Public Function ChangeBNF(ByVal NewBNF As String) As VoceError           'change bfn on asr
        Dim risChange As VoceError
        Dim s As String
        Dim file_exists As Boolean
        Dim rbnf As String

        If Left(NewBNF, Engine.FlashPath.Length) <> Engine.FlashPath Then
            rbnf = Engine.FlashPath + "\" + NewBNF
        Else
            rbnf = NewBNF
        End If

        file_exists = File.Exists(rbnf)

        If Not file_exists Then
            If m_par.FTPADDR <> "" Then
                file_exists = VoceUtility.GetFtpFile(rbnf, NewBNF, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                If file_exists Then
                    risChange = VoceError.AllOK
                Else
                    risChange = VoceError.VOCE_ASR_BNFNOTEXISTS
                End If
            Else
                risChange = VoceError.VOCE_ASR_BNFNOTEXISTS
            End If
        End If

        If (risChange = VoceError.AllOK) Then
            risChange = ChangeBNFRAW(rbnf, False)
        End If
        s = "DLL - ChangeBNF " + risChange.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risChange

    End Function
    ''' <summary>
    ''' Same follow-up choice as ChangeGrammarRAW; Reinitialize reads m_actualbnf when the engine
    ''' runs in BNF mode.
    ''' </summary>
    Public Function ChangeBNFRAW(ByVal Newbnf As String, ByVal restart As Boolean) As VoceError           'change bnf on asr
        Dim risChange As VoceError

        If restart Then
            ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
        Else
            If Not m_par.fullDupleax Then
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize
            Else
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
            End If
        End If
        m_actualbnf = Newbnf
        m_actualrule = "<start>"
        risChange = StopASR(m_hwnd)
        Return risChange
    End Function
    ''' <summary>
    ''' Unlike the grammar path, the FlashPath prefix is always added, and a download is tried
    ''' whenever an FTP address is set, even if the file already exists locally.
    ''' </summary>
    Public Function ChangeUserProfile(ByVal NewUserProfile As String) As VoceError      'change user profile on asr
        Dim rspa As String
        Dim risChange As VoceError
        rspa = Engine.FlashPath + "\" + NewUserProfile
        If m_par.FTPADDR <> "" Then
            If VoceUtility.GetFtpFile(rspa, NewUserProfile, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD) Then
                risChange = VoceError.AllOK
            End If
        End If

        ' Success here rests only on whether the file exists locally after the download attempt;
        ' the download result itself is overwritten.
        If File.Exists(rspa) Then
            risChange = VoceError.AllOK
            risChange = ChangeUserProfileRAW(rspa, False)
        Else
            risChange = VoceError.VOCE_ASR_GRAMMARNOTEXISTS
        End If
        Dim s As String = "DLL - ChangeUserProfile " + risChange.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risChange
    End Function
    ''' <summary>
    ''' Stores the profile path for the next Reinitialize, records the follow-up with the same rule
    ''' as the other RAW changes, and stops the engine.
    ''' </summary>
    Public Function ChangeUserProfileRAW(ByVal NewUserProfile As String, ByVal restart As Boolean) As VoceError      'change user profile on asr
        Dim risChange As VoceError

        If restart Then
            ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
        Else
            If Not m_par.fullDupleax Then
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize
            Else
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
            End If
        End If
        m_actualspa = NewUserProfile

        risChange = StopASR(m_hwnd)

        Return risChange
    End Function

    ''' <summary>
    ''' Same download-then-check pattern as ChangeUserProfile, applied to the dictionary path.
    ''' </summary>
    Public Function ChangeDictionary(ByVal NewDictionary As String) As VoceError               'change dictionary on asr
        Dim rdct As String
        Dim risChange As VoceError
        rdct = Engine.FlashPath + "\" + NewDictionary
        If m_par.FTPADDR <> "" Then
            If VoceUtility.GetFtpFile(rdct, NewDictionary, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD) Then
                risChange = VoceError.AllOK
            End If
        End If
        If File.Exists(rdct) Then
            risChange = VoceError.AllOK

            risChange = ChangeUserDictionaryRAW(rdct, False)
        Else
            risChange = VoceError.VOCE_ASR_GRAMMARNOTEXISTS
        End If
        Dim s As String = "DLL - ChangeDictionary " + risChange.ToString
        VoceUtility.addtolog(s, LogType.LogData)
        Return risChange
    End Function
    ''' <summary>
    ''' Only stores the value and bonus; the native SetBonus call is made through
    ''' CheckAnswer.setConfidenceBonus.
    ''' </summary>
    Public Sub SetCheckParameter(ByVal number As String, ByVal bonus As Integer)
        BonusValue = bonus
        BonusString = number
    End Sub
    ''' <summary>
    ''' Stores the dictionary path, not a profile, despite the parameter name; the follow-up and
    ''' stop follow the same pattern as the other RAW changes.
    ''' </summary>
    Public Function ChangeUserDictionaryRAW(ByVal NewUserProfile As String, ByVal restart As Boolean) As VoceError
        Dim risChange As VoceError

        If restart Then
            ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
        Else
            If Not m_par.fullDupleax Then
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize
            Else
                ActionASRAfterEnd = ActASRAfterEnd.ReInitialize_and_restart
            End If
        End If

        m_actualdct = NewUserProfile

        risChange = StopASR(m_hwnd)

        Return risChange
    End Function

    ''' <summary>
    ''' Frees the engine only when it is stopped; a running engine gets VOCE_ASR_ASRMUSTBESTOPPED
    ''' and stays allocated.
    ''' </summary>
    Public Function destroy() As VoceError
        If GetASRState(m_hwnd) = 0 Then
            Return UninitASR(m_hwnd)
        Else
            Return VoceError.VOCE_ASR_ASRMUSTBESTOPPED
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the engine from the stored paths once it is stopped: it frees the old instance,
    ''' then initializes with the overload that matches the current mode.
    ''' </summary>
    Public Function Reinitialize() As VoceError           're-initialize ASR
        Dim s As String

        If GetASRState(m_hwnd) = 0 Then
            UninitASR(m_hwnd)
            ' An active training session overrides the stored mode: with no bnfname the training
            ' grammar is used, otherwise the training BNF is used, and only outside training does
            ' m_usebnf choose between BNF and grammar.
            If m_usebnf Or Me.Train.isTraining Then
                If Me.Train.isTraining AndAlso Me.Train.bnfname = "" Then
                    ' InitializeRAW writes the paths it receives back into the fields, so after a
                    ' training re-initialization those fields hold the training files until
                    ' Initialize rebuilds them.
                    Reinitialize = InitializeRAW(m_par.DatFile, Engine.FlashPath + "\" + Me.Train.m_grammar, m_actualspa, m_actualrule, m_maxword)
                ElseIf Me.Train.isTraining Then
                    Reinitialize = InitializeRAW(m_par.DatFile, Engine.FlashPath + "\" + Me.Train.bnfname, m_actualdct, m_actualspa, m_actualrule, m_maxword)
                Else
                    Reinitialize = InitializeRAW(m_par.DatFile, m_actualbnf, m_actualdct, m_actualspa, m_actualrule, m_maxword)
                End If
            Else
                Reinitialize = InitializeRAW(m_par.DatFile, m_actualgrm, m_actualspa, m_actualrule, m_maxword)
            End If
        Else
            Reinitialize = VoceError.VOCE_ASR_ASRMUSTBESTOPPED
        End If
        s = "DLL - Reinitialize " + Reinitialize.ToString
        VoceUtility.addtolog(s, LogType.LogData)
    End Function

    ''' <summary>
    ''' Passes processed ByRef in both directions, so a subscriber's True reaches endTraining and
    ''' suppresses the FTP upload.
    ''' </summary>
    Private Sub Train_BeforeUploadSpa(ByRef processed As Boolean) Handles Train.BeforeUploadSpa
        RaiseEvent BeforeUploadSPA(processed)


    End Sub

    ''' <summary>
    ''' Holds the expected answer for a confirmation; LocationToConfirm.SpeakNext fills it when the
    ''' last step has been spoken.
    ''' </summary>
    Public Class CheckAnswer
        Private m_correctvalue As String
        Private m_tipo As Integer
        Private m_tipominore As Integer
        Private m_Errore As String
        Private m_LessQuestion As String
        Private m_initialized As Boolean = False
        Private m_lessvalueinserted As String = ""
        Public Property lessvalueinserted() As String
            Get
                Return m_lessvalueinserted
            End Get
            Set(ByVal Value As String)
                m_lessvalueinserted = Value
            End Set
        End Property
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Untyped property; assigning it any value also clears lessvalueinserted, so each new
        ''' check starts without a stored partial answer.
        ''' </summary>
        Public Property initialized()
            Get
                Return m_initialized
            End Get
            Set(ByVal Value)
                m_initialized = Value
                m_lessvalueinserted = ""
            End Set
        End Property
        Public Property CorrectValue() As String
            Get
                Return m_correctvalue
            End Get
            Set(ByVal Value As String)
                m_correctvalue = Value
            End Set
        End Property
        Public Property Type() As Integer
            Get
                Return m_tipo
            End Get
            Set(ByVal Value As Integer)
                m_tipo = Value
            End Set
        End Property
        Public Property TypeMinor() As Integer
            Get
                Return m_tipominore
            End Get
            Set(ByVal Value As Integer)
                m_tipominore = Value
            End Set
        End Property
        Public Property Errors() As String
            Get
                Return m_Errore
            End Get
            Set(ByVal Value As String)
                m_Errore = Value
            End Set
        End Property
        Public Property LessQuestion() As String
            Get
                Return m_LessQuestion
            End Get
            Set(ByVal Value As String)
                m_LessQuestion = Value
            End Set
        End Property
        ''' <summary>
        ''' Hands the string and bonus to the native SetBonus and returns its result as a VoceError.
        ''' </summary>
        Public Function setConfidenceBonus(ByVal checkString As String, ByVal bonus As Integer) As VoceError
            Return SetBonus(VoceUtility.StrToPtr(checkString), bonus)
        End Function
    End Class

    ''' <summary>
    ''' Walks a list of prompts spoken one at a time, counting them with NumberOfStepToConfirm;
    ''' StepToConfirm has to be assigned before IsCheck or SpeakNext is called.
    ''' </summary>
    Public Class LocationToConfirm
        Public checkdigit As String                 'save the value to confirm
        Public WordCofirmStep As String             'save the step of confirm
        Public StepToConfirm() As String            'save the step of confirm
        Public ErrorCheckDigitSentence As String    'broken sentence in case the checkdigit is wrong
        Public initialized As Boolean = False
        Public NumberOfStepToConfirm As Integer = 0
        Public replyString As String
        ''' <summary>
        ''' True once the counter has passed the last index; for example, with three steps the upper
        ''' bound is 2, so this turns True after the third SpeakNext.
        ''' </summary>
        Public Function IsCheck() As Boolean        'false when the last step has not yet been reached
            If StepToConfirm.GetUpperBound(0) < NumberOfStepToConfirm Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Speaks the step at the current counter and advances it; it returns False, and speaks
        ''' nothing, once every step has been spoken.
        ''' </summary>
        Public Function SpeakNext() As Boolean      'increase the # of step to confirm
            If StepToConfirm.GetUpperBound(0) >= NumberOfStepToConfirm Then
                Engine.Instance.TTS.SpeakUp(StepToConfirm(NumberOfStepToConfirm))
                ' On the last step the check is armed: CheckAnswer gets the expected checkdigit,
                ' Type 0 and the error sentence, and the bonus from Parameter is stored for that
                ' digit string.
                If (StepToConfirm.GetUpperBound(0) = NumberOfStepToConfirm) Then
                    Dim check As CheckAnswer = Engine.Instance.ASR.AnswerToCheck
                    check.initialized = True
                    check.CorrectValue = checkdigit
                    check.Type = 0
                    check.Errors = ErrorCheckDigitSentence
                    Engine.Instance.ASR.SetCheckParameter(checkdigit, Engine.Instance.PAR.BonusValue)
                End If
                NumberOfStepToConfirm = NumberOfStepToConfirm + 1
                Return True
            Else
                'finish confirm
                Return False
            End If

        End Function

    End Class

    ''' <summary>
    ''' Runs speaker training: it cycles the word list for a set number of passes, starts native
    ''' training against a grammar or BNF, and on completion saves, optionally uploads, and restarts
    ''' recognition.
    ''' </summary>
    Public Class Training
        Private Words As ArrayList
        ''' <summary>
        ''' m_loop counts the passes left and m_word is the index of the current word; both are
        ''' reset when training starts.
        ''' </summary>
        Private m_loop As Integer = 3
        Private m_word As Integer = 0
        Private m_startingspa As String
        Private m_finalspa As String
        Private m_finaldct As String
        Friend m_grammar As String
        Private myasr As m_ASR
        Private m_lastword As String
        Private m_started As Boolean = False
        Public bnfname As String
        Public ReadOnly Property isTraining() As Boolean
            Get
                Return m_started
            End Get
        End Property

        Public Event BeforeUploadSpa(ByRef processed As Boolean)
        Private m_par As Parameter

        Public ReadOnly Property LastWord() As String
            Get
                Return m_lastword
            End Get
        End Property

        ''' <summary>
        ''' Advances through the words and wraps at the end, using up one pass each time it wraps;
        ''' when no passes are left it returns "" and LastWord keeps the previous word.
        ''' </summary>
        Public Function NextWord() As String
            ' Example: words a and b with two passes and m_word starting at -1 give a, b, a, b,
            ' then "", because the second wrap takes m_loop to zero.
            If m_word = Words.Count - 1 Then
                m_word = 0
                m_loop = m_loop - 1
                If m_loop = 0 Then
                    Return ""
                End If
            Else
                m_word = m_word + 1
            End If
            m_lastword = Words(m_word)
            Return m_lastword
        End Function

        Protected Friend Sub New(ByVal tmpasr As m_ASR, ByVal m_para As Parameter)
            Words = New ArrayList
            myasr = tmpasr
            m_par = m_para
        End Sub

        ''' <summary>
        ''' Only valid after a training start; otherwise it returns StartTrainingBeforeEnd and
        ''' changes nothing.
        ''' </summary>
        Public Function endTraining() As VoceError
            Dim risTrain As VoceError
            Dim s As String
            ' Order matters: the flag is cleared before saving so the later Reinitialize and
            ' Initialize no longer take the training paths; save then stop then uninitialize, then
            ' upload, then initialize and activate.
            If m_started Then
                System.Threading.Thread.Sleep(500)
                m_started = False

                risTrain = TrainingSave()
                s = "DLL - endTraining - TrainingSave " + risTrain.ToString
                VoceUtility.addtolog(s, LogType.LogData)

                ' If saving fails, training is not stopped, the engine is not uninitialized or
                ' restarted, and the save error is returned.
                If risTrain = VoceError.AllOK Then
                    risTrain = TrainingStop()
                    s = "DLL - endTraining - TrainingStop " + risTrain.ToString
                    VoceUtility.addtolog(s, LogType.LogData)
                    Engine.Instance.ASR.UnInitialize()
                End If
                If risTrain = VoceError.AllOK Then
                    Dim processed As Boolean = False
                    RaiseEvent BeforeUploadSpa(processed)
                    If Not processed Then
                        If Engine.Instance.PAR.FTPADDR <> "" Then
                            ' Upload results are only logged, since risTrain is replaced by the
                            ' Initialize result further down.
                            risTrain = UploadSPA()
                            s = "DLL - endTraining - UploadSPA " + risTrain.ToString
                            VoceUtility.addtolog(s, LogType.LogData)
                            risTrain = UploadDCT()
                            s = "DLL - endTraining - UploadDCT " + risTrain.ToString
                            VoceUtility.addtolog(s, LogType.LogData)
                        End If
                    End If

                    System.Threading.Thread.Sleep(500)

                    risTrain = myasr.Initialize()
                    s = "DLL - endTraining - Initialize " + risTrain.ToString
                    VoceUtility.addtolog(s, LogType.LogData)
                    ' Goes through the activated setter: if m_activated was already True this
                    ' records Restart and stops, otherwise it starts the engine.
                    myasr.activated = True
                End If

            Else
                risTrain = VoceError.StartTrainingBeforeEnd
            End If
            endTraining = risTrain

            s = "DLL - endTraining " + risTrain.ToString
            VoceUtility.addtolog(s, LogType.LogData)
        End Function

        ''' <summary>
        ''' Loads the words, resets the counters, checks for the starting profile and grammar under
        ''' the GetIpsmNew folder, fetching them by FTP, and then starts native grammar training.
        ''' </summary>
        Public Function TrainingStart(ByVal NumOfIteration As Integer, ByVal StartingSpa As String, ByVal EndingSpa As String, ByVal Grammar As String, ByVal STwords() As String) As VoceError
            Dim i As Integer
            Dim risChange As VoceError
            Dim s As String
            Dim completed_SPa_path As String = ""

            Words.Clear()
            For i = LBound(STwords) To UBound(STwords)
                Words.Add(STwords(i))
            Next

            ' -1 makes the first NextWord return the first word.
            m_word = -1
            m_loop = NumOfIteration
            m_finalspa = EndingSpa
            m_grammar = Grammar
            ' An empty bnfname is what makes Reinitialize choose the grammar path during this
            ' training.
            bnfname = ""
            risChange = VoceError.AllOK
            Dim file_exists As Boolean
            Dim rGrammar As String
            If StartingSpa <> "" Then

                completed_SPa_path = VoceUtility.GetIpsmNew + "\" + StartingSpa
                ' The starting profile is requested by FTP whenever a name is given, even if it
                ' exists locally, and the result rests only on File.Exists afterward.
                VoceUtility.GetFtpFile(completed_SPa_path, StartingSpa, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                file_exists = File.Exists(completed_SPa_path)
                If file_exists Then
                    risChange = VoceError.AllOK
                Else
                    risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                End If
            Else
                completed_SPa_path = ""
            End If
            ' The grammar is fetched only when it is missing locally, and only when an FTP address
            ' is set.
            If (risChange = VoceError.AllOK) Then
                rGrammar = VoceUtility.GetIpsmNew + "\" + Grammar
                file_exists = File.Exists(rGrammar)
                If Not file_exists Then
                    If m_par.FTPADDR <> "" Then

                        file_exists = VoceUtility.GetFtpFile(rGrammar, Grammar, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                        If file_exists Then
                            risChange = VoceError.AllOK
                        Else
                            risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                        End If
                    Else
                        risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                    End If
                End If

                If (risChange = VoceError.AllOK) Then
                    ' The session is marked started before the native call, so isTraining becomes
                    ' True even if StartTraining returns an error.
                    m_started = True
                    risChange = TrainingStartRaw(completed_SPa_path, VoceUtility.GetIpsmNew + "\" + Grammar)
                    TrainingStart = risChange
                Else
                    TrainingStart = risChange
                End If
            Else
                TrainingStart = risChange
            End If
            s = "DLL - TrainingStart " + TrainingStart.ToString
            VoceUtility.addtolog(s, LogType.LogData)

        End Function

        ''' <summary>
        ''' BNF variant: the starting and ending names come without extensions, so "user1" means
        ''' "user1.spa" and, for the end, also "user1.dct".
        ''' </summary>
        Public Function TrainingStartBNF(ByVal NumOfIteration As Integer, ByVal StartingName As String, ByVal Endingname As String, ByVal bnf_name As String, ByVal STwords() As String) As VoceError
            Dim i As Integer
            Dim risChange As VoceError
            Dim s As String
            Dim completed_SPa_path As String = ""
            bnfname = bnf_name
            Words.Clear()
            For i = LBound(STwords) To UBound(STwords)
                Words.Add(STwords(i))
            Next

            m_word = -1
            m_loop = NumOfIteration
            m_finalspa = Endingname & ".spa"
            m_finaldct = Endingname & ".dct"
            risChange = VoceError.AllOK
            Dim file_exists As Boolean
            Dim rBnf As String
            If StartingName <> "" Then

                completed_SPa_path = VoceUtility.GetIpsmNew + "\" + StartingName & ".spa"
                VoceUtility.GetFtpFile(completed_SPa_path, StartingName & ".spa", m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                file_exists = File.Exists(completed_SPa_path)
                If file_exists Then
                    risChange = VoceError.AllOK
                Else
                    risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                End If
            Else
                completed_SPa_path = ""
            End If
            If (risChange = VoceError.AllOK) Then
                rBnf = VoceUtility.GetIpsmNew + "\" + bnfname
                file_exists = File.Exists(rBnf)
                If Not file_exists Then
                    If m_par.FTPADDR <> "" Then

                        file_exists = VoceUtility.GetFtpFile(rBnf, bnfname, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
                        If file_exists Then
                            risChange = VoceError.AllOK
                        Else
                            risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                        End If
                    Else
                        risChange = VoceError.TRAINING_FILE_NOT_EXISTS
                    End If
                End If

                If (risChange = VoceError.AllOK) Then
                    m_started = True
                    ' The starting profile path and the BNF path are both under GetIpsmNew; the
                    ' profile path is empty when no starting name was given.
                    risChange = TrainingStartRawBNF(completed_SPa_path, VoceUtility.GetIpsmNew + "\" + bnfname)
                    TrainingStartBNF = risChange
                Else
                    TrainingStartBNF = risChange
                End If
            Else
                TrainingStartBNF = risChange
            End If
            s = "DLL - TrainingStart " + TrainingStartBNF.ToString
            VoceUtility.addtolog(s, LogType.LogData)

        End Function

        ''' <summary>
        ''' Passes the word to train straight to the native side.
        ''' </summary>
        Public Sub SetWord(ByVal word As String)
            SetWordToTrain(VoceUtility.StrToPtr(word))
        End Sub


        Public Function TrainingStartRaw(ByVal StartingSpa As String, ByVal Grammar As String) As VoceError
            Return StartTraining(VoceUtility.StrToPtr(StartingSpa), VoceUtility.StrToPtr(Grammar))
        End Function

        Public Function TrainingStartRawBNF(ByVal StartingSpa As String, ByVal BNFName As String) As VoceError
            Return StartTrainingBNF(VoceUtility.StrToPtr(StartingSpa), VoceUtility.StrToPtr(BNFName))
        End Function

        ''' <summary>
        ''' Both saves are always attempted; a profile save error is reported first, otherwise the
        ''' dictionary save result is returned.
        ''' </summary>
        Public Function TrainingSave() As VoceError

            Dim SaveSpa_ris, SaveDct_ris, finalrsi As VoceError
            Dim toStore As String = VoceUtility.GetIpsmNew + "\" + m_finalspa
            SaveSpa_ris = SaveSpa(VoceUtility.StrToPtr(toStore))

            toStore = VoceUtility.GetIpsmNew + "\" + m_finaldct

            SaveDct_ris = SaveDct(VoceUtility.StrToPtr(toStore))


            If SaveSpa_ris = VoceError.AllOK Then
                finalrsi = SaveDct_ris
            Else
                finalrsi = SaveSpa_ris
            End If
            Return finalrsi
        End Function

        Public Function TrainingStop() As VoceError
            TrainingStop = TrainingStopRaw()
        End Function
        Public Function TrainingStopRaw() As VoceError
            TrainingStopRaw = StopTraining()
        End Function
        ''' <summary>
        ''' Uploads the file written by TrainingSave, using the bare file name as the remote name.
        ''' </summary>
        Public Function UploadSPA() As VoceError

            Dim toStore As String = VoceUtility.GetIpsmNew + "\" + m_finalspa
            Return UploadRaw(toStore, m_finalspa, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
        End Function

        Public Function UploadDCT() As VoceError
            Dim toStore As String = VoceUtility.GetIpsmNew + "\" + m_finaldct
            Return UploadRaw(toStore, m_finaldct, m_par.FTPADDR, m_par.FTPUSR, m_par.FTPPWD)
        End Function

        ''' <summary>
        ''' Returns TRAINING_FILE_NOT_EXISTS whenever PutFtpFile reports failure, whatever the
        ''' cause.
        ''' </summary>
        Public Function UploadRaw(ByVal localfile As String, ByVal remotefile As String, ByVal ftpsrv As String, ByVal ftpusr As String, ByVal ftppwd As String) As VoceError
            If VoceUtility.PutFtpFile(localfile, remotefile, ftpsrv, ftpusr, ftppwd) Then
                Return VoceError.AllOK
            Else
                Return VoceError.TRAINING_FILE_NOT_EXISTS
            End If
        End Function
    End Class

    ''' <summary>
    ''' Reads and writes the microphone level through the native side each time; nothing is cached
    ''' here.
    ''' </summary>
    Public Property MicVolume() As Integer
        Get
            Return GetVolumeMic(m_hwnd)
        End Get
        Set(ByVal Value As Integer)
            SetVolumeMic(m_hwnd, Value)
        End Set
    End Property

    ''' <summary>
    ''' Marks the regex as temporary, then swaps it in; ReSwapRegex restores the regex but leaves
    ''' isRegexTemp set.
    ''' </summary>
    Public Sub TempRegex(ByVal newregex As String)
        isRegexTemp = True
        Swapregex(newregex)
    End Sub
    ''' <summary>
    ''' ChangeRegex always returns AllOK, so the swap flag is set unconditionally and the saved
    ''' regex is the one that includes any special list appended to it.
    ''' </summary>
    Public Sub Swapregex(ByVal Newregex As String)
        m_swapregex = m_actualregex
        Me.ChangeRegex(Newregex)
        swappedRegex = True
    End Sub
    Public isRegexTemp As Boolean = False
    Public Sub ReSwapRegex()
        If swappedRegex Then
            Me.ChangeRegex(m_swapregex)
            swappedRegex = False
        End If
    End Sub


End Class
