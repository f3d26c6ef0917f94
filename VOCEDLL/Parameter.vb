' Holds the runtime settings of the voice component and fills them from an INI-style text file of
' KEY=value lines. The caller creates the object with a window handle and calls
' initStructureForINI to create or clear the collections and reset a few fields. LoadFromINI then
' reads the file and passes each line to CheckLinea, which sets typed fields, adds spoken command
' phrases to ElencoSpecial and builds the remapping, regex, TTS-regex and DLL lists from keys with
' known prefixes. Some keys act at once: they change the amplification, start performance logging,
' rebuild the socket's E2A array or load the beep wave file. LICENCE lines are checked with
' SerialNumber, and the outcome is exposed through Licenced, LicenceIsTemp and LicenceIsLight.
Imports System
Imports System.IO
Imports System.Text
Imports DASDKCE
Public Class Parameter
    Private StartTimer As Long
    ''' <summary>
    ''' Values returned by SerialNumber.chkSerialNumber. When a licence is accepted, Full replaces
    ''' any other type, Light replaces only Temp or None, and Temp is taken only while the current
    ''' type is Temp or None.
    ''' </summary>
    Public Enum TypeLicence As Integer
        Full = 0
        Light = 1
        Temp = 2
        None = 3
    End Enum

    ''' <summary>
    ''' Result of the last LoadFromINI call, exposed through LastError.
    ''' </summary>
    Private mLastError As VoceError
    Private apppath As String
    ''' <summary>
    ''' Default table text handed to Engine.Instance.SOCKET.CreaE2AArray when an EBCDIC line is
    ''' read; an E2ATABLE line replaces it and rebuilds the array immediately.
    ''' </summary>
    Private m_e2a As String = "000001002003156009134127151141142011012013014015016017018019157133008135024025146143028029030031128129130131132010023027136137138139140005006007144145022147148149150004152153154155020021158026032160226228064225227229092241176046060040043033038123234235125237238239236223167036042041059094045047194196192193195197199209249044037095062063248201202203200205206207204181058163224039061034216097098099100101102103104105171187240253254177091106107108109110111112113114170186230184198164096168115116117118119120121122161191208221222174162035165183169093182188189190172124175126180215233065066067068069070071072073173244246242243245232074075076077078079080081082185251252166250255231247083084085086087088089090178212214210211213048049050051052053054055056057179219220217218159"
    Private mDatFile As String
    Private mgrmname As String
    Private mspaname As String
    Private mremoteip As String
    Private mtlw As String
    Private mremoteport As String
    Private mLocalPort As String
    Private mStartingRule As String
    Private mStartingRegex As String
    ''' <summary>
    ''' Set by the licence branch of CheckLinea: a Full licence clears both flags, and a Light
    ''' licence clears m_lictmp.
    ''' </summary>
    Friend m_lictmp As Boolean = False
    Friend m_liclight As Boolean = False


    Public voceLH_CTX_PARAM_ACCURACY As Integer = 99999
    Public voceLH_CTX_PARAM_MAXNBEST_SECONDPASS As Integer = 99999
    Public voceLH_CTX_PARAM_TSILENCE As Integer = 99999
    Public voceLH_CTX_PARAM_TSILENCE_FX As Integer = 99999
    Public voceLH_FX_PARAM_ABSOLUTE_THRESHOLD As Integer = -6000
    Public voceLH_FX_PARAM_FARTALK As Integer = 99999
    Public voceLH_REC_PARAM_GARBAGE As Integer = 99999
    Public voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX As Integer = 99999
    Public voceLH_FX_PARAM_MINSPEECH As Integer = 99999
    Public voceLH_CTX_PARAM_MAXNBEST As Integer = 99999

    Public AGC As Boolean = False
    Public RULETOREGEX As Boolean = True

    Public TRAININGCONFIDENCE As Integer = 4000
    Public NUMOFBUFFER As Integer = 200

    Public REGEX_CHECK_ONLY_BEST_RESULT As Boolean = True
    Public DISCONNECTSTR As String = "KO"
    Public RECONNECTEDSTR As String = ""
    Public ALLOW_REJECTED_RESULT As Boolean = True
    Public DISCONNECT_REPEAT_TIME As Long = 20


    Public PriorityValue As Integer = 150
    ''' <summary>
    ''' Built from VocePath when the object is constructed, before the constructor body runs;
    ''' CheckLinea matches the LOGPATH key but leaves this field unchanged.
    ''' </summary>
    Public LogPath As String = Me.VocePath & "\vo-ce.log"
    Public CoreFilePath As String = ""
    Public PRIORITY_DURINGTTS As Integer = 255
    Public QuantumValue As Integer = 100
    Public StopProfile As Integer = 0
    Public Rdp As Boolean = False
    Public RestartTTSWord As String = ""
    Public RunAsrAtStartup As Boolean = False
    Public fullDupleax As Boolean = False
    Public LockKeyboard As Boolean = False
    Public RemapFirstMatch As Boolean = False
    Public RecognizeOnlyFirstUtterance As Boolean = False
    Public strted As Boolean = True

    'Parametri vocali
    Public Volume As Integer = 90
    Public Rate As Integer = 50
    Private mAmplify As Long = 0&
    ''' <summary>
    ''' The setter calls m_ASR.ChangeAmpli before it stores the value, so if that call throws,
    ''' mAmplify keeps its old value and the exception goes to the caller. For AMPLIFY lines,
    ''' CheckLinea's Catch turns it into a False result.
    ''' </summary>
    Public Property Amplify() As Long
        Get
            Amplify = mAmplify
        End Get
        Set(ByVal Value As Long)
            m_ASR.ChangeAmpli(Value)

            mAmplify = Value
        End Set

    End Property
    ''' <summary>
    ''' Replaced by the TTSESC key, whose value is a decimal character code turned into a character
    ''' by Val and Chr.
    ''' </summary>
    Public ESCTTS As String = Chr(27)
    Public BatteryLevel As Integer = 15
    Public BatteryWarning As String
    Public MaxWord As Integer = 0 ' da settare prima dell'uso però
    Public Conf As Integer = 5000
    Public ConfThres As Integer = 500
    ''' <summary>
    ''' Constant: the getter returns True whatever the settings are.
    ''' </summary>
    Public ReadOnly Property UseBNF() As Boolean
        Get
            Return True
        End Get
    End Property
    Private _mlistregexspecial As String = ""
    ''' <summary>
    ''' Built once and cached. For two commands "a" and "b" the result is "|\Aa\z|\Ab\z": the
    ''' leading bar is kept and only the trailing one is removed. If every command is empty, the
    ''' result is "" and it is rebuilt on each call. initStructureForINI empties it, so it is rebuilt
    ''' from the commands of the next INI load. Phrases are inserted without escaping, so regex
    ''' metacharacters in them act as pattern syntax.
    ''' </summary>
    Public ReadOnly Property ListRegexSpecial() As String
        Get
            ' This set of phrases differs from ElencoSpecial: WRMCMDASK, WHATCANISAY and REPEATSTR
            ' appear here but CheckLinea does not add them there, while the restart, adaptation,
            ' amplify, call and dial commands are only in ElencoSpecial.
            If _mlistregexspecial = "" Then
                _mlistregexspecial = "|"
                If WRMCMD <> "" Then
                    _mlistregexspecial &= "\A" & WRMCMD & "\z|"
                End If
                If WRMCMDASK <> "" Then
                    _mlistregexspecial &= "\A" & WRMCMDASK & "\z|"
                End If
                If WHATCANISAY <> "" Then
                    _mlistregexspecial &= "\A" & WHATCANISAY & "\z|"
                End If
                If VOLUMEUPCMD <> "" Then
                    _mlistregexspecial &= "\A" & VOLUMEUPCMD & "\z|"
                End If
                If VOLUMEDOWNCMD <> "" Then
                    _mlistregexspecial &= "\A" & VOLUMEDOWNCMD & "\z|"
                End If
                If RATEUPCMD <> "" Then
                    _mlistregexspecial &= "\A" & RATEUPCMD & "\z|"
                End If
                If RATEDOWNCMD <> "" Then
                    _mlistregexspecial &= "\A" & RATEDOWNCMD & "\z|"
                End If
                If REPEATANSWERYES <> "" Then
                    _mlistregexspecial &= "\A" & REPEATANSWERYES & "\z|"
                End If
                If REPEATANSWERNO <> "" Then
                    _mlistregexspecial &= "\A" & REPEATANSWERNO & "\z|"
                End If
                If MUTESTR <> "" Then
                    _mlistregexspecial &= "\A" & MUTESTR & "\z|"
                End If
                If MICSTRON <> "" Then
                    _mlistregexspecial &= "\A" & MICSTRON & "\z|"
                End If
                If MICSTROFF <> "" Then
                    _mlistregexspecial &= "\A" & MICSTROFF & "\z|"
                End If
                If REPEATSTR <> "" Then
                    _mlistregexspecial &= "\A" & REPEATSTR & "\z|"
                End If
                If Microsoft.VisualBasic.Right(_mlistregexspecial, 1) = "|" Then
                    _mlistregexspecial = Microsoft.VisualBasic.Left(_mlistregexspecial, _mlistregexspecial.Length - 1)
                End If
            End If
            Return _mlistregexspecial
        End Get
    End Property

    Public MUTESTR As String
    Public MICSTRON As String
    Public MICSTROFF As String
    Public MUTEOFFPHRASE As String
    Public MUTEONPHRASE As String
    Public MUTEOFFWARNING As String
    Public WHATCANISAY As String
    Public VOLUMEDOWNCMD As String
    Public VOLUMEDOWNSTR As String
    Public VOLUMEUPCMD As String
    Public VOLUMEUPSTR As String
    Public ADAPTATIONSTARTCMD As String
    Public ADAPTATIONSTOPCMD As String
    Public ADAPTATIONSTARTSTR As String
    Public ADAPTATIONSTOPSTR As String
    Public AMPLIFYUPSTR As String
    Public AMPLIFYDOWNSTR As String
    Public RATEDOWNCMD As String
    Public AMPLIFYUPCMD As String
    Public AMPLIFYDOWNCMD As String


    Public RATEDOWNSTR As String
    Public RATEUPCMD As String
    Public RATEUPSTR As String
    Public REPEATANSWERYES As String
    Public REPEATANSWERNO As String
    Public REPEATSTR As String
    Public CONFIRMPHRASE As String
    Public DIALLCMD As String
    Public CANCELCALLCMD As String
    Public CONFIRMNUMBER As String
    'Parametri DECIR
    Public ebcdic As Boolean = False
    Public http As Boolean = False
    Public keybbuf As Boolean = True
    Public autoenter As Boolean = True
    Public shadow As Boolean = False
    Public control As Boolean = False
    Public KeepAlive As Boolean = False
    Public KeepAliveString As String = "KEEP"
    Public KeepAliveTime As Long = 15
    Public reset As Boolean = False
    Public timeout As Integer = 30
    Public logtofile As Integer = 0
    ''' <summary>
    ''' Can be set directly from the INI through the ENGINE_CONNECTED key.
    ''' </summary>
    Friend ENGINE_CONNECTED As Boolean = False
    Friend ISRECOGNIZING As Boolean = False
    ''' <summary>
    ''' Recreated empty by initStructureForINI; CheckLinea does not add entries to it.
    ''' </summary>
    Public Myanswer As Answers
    ''' <summary>
    ''' Filled by TTSREGEX lines, and replaced by a new empty list on each initStructureForINI call.
    ''' </summary>
    Public myRegexTTS As RegexTTS_list
    Friend ENGINEPAR As Boolean = False

    Public voceASRFX_PARAM_START_ENABLE As Integer = 9999
    Public voceASRFX_PARAM_TS_MODE As Integer = 9999
    Public voceASRFX_PARAM_ABSOLUTE_THRESHOLD As Integer = 9999
    Public voceASRFX_PARAM_TS As Integer = 9999
    Public voceASRREC_PARAM_TS_MODE As Integer = 9999
    Public voceASRREC_PARAM_SECONDPASS_ENABLE As Integer = 9999
    Public voceASRREC_PARAM_MAXNBEST_SECONDPASS As Integer = 9999
    Public voceASRREC_PARAM_MAXNBEST As Integer = 9999
    Public voceASRREC_CTXPARAM_TS As Integer = 9999
    Public voceASRREC_CTXPARAM_ACCURACY As Integer = 9999
    Public voceASRREC_CTXPARAM_GARBAGE As Integer = 50

    ''' <summary>
    ''' Together with logtofile, sets the detail level passed to LogPerf.StartLog by
    ''' PerfLogInterval, which uses the larger of the two.
    ''' </summary>
    Public TCPlog As Integer = 0
    Public STARTSPEAK As String = ""
    Public STOPSPEAK As String = ""
    Public WRMCMD As String = ""
    Public WRMCMDASK As String = ""
    Public WRMSTR As String = ""
    Public WRMPROGRAM As String = ""
    Public WRMPARAMETER As String = ""
    Public SAMPLERECCMD As String
    Public SAMPLERECSTR As String
    Public vocestarted As String = ""
    Public FTPUSR As String = ""
    Public FTPADDR As String = ""
    Public FTPPWD As String = ""
    Public SHELLPROGRAM As String = ""
    Public SHELLPARAMETER As String = ""

    Friend ActualRule As String
    Public SendBackResult As Boolean = False
    Public IniLicence As String = ""
    Friend TmpLicence As String = ""
    ''' <summary>
    ''' Set to True only when a LICENCE line validates; initStructureForINI sets it back to False
    ''' through Licenced.
    ''' </summary>
    Private m_licenced As Boolean = False
    ''' <summary>
    ''' Compared in CheckLinea to decide whether a newly validated licence may replace the current
    ''' one. initStructureForINI leaves it unchanged, as it does IniLicence.
    ''' </summary>
    Private type_licence As TypeLicence = TypeLicence.None
    Public MAKECALLCMD As String = ""
    Public ANSWERCALLSTR As String = ""
    Public ASKFORNUMBERSTR As String = ""
    Public voip As Boolean = False

    Public TRAININGSTART As String = "OK"
    Public TRAININGSAYWORD As String = "?"
    Public TRAININGPLEASEREPEAT As String = "?"
    Public TRAININGEND As String = "OK"
    Public TRAININGENDWORD As String = "END"

    Public VOIPSTRREALM As String = ""
    Public VOIPFILECONFIG As String = ""
    Public HANGUPSTR As String = ""
    Public ERRORVOIP As String = ""
    Public landscape As Boolean = False
    Public codepage As String = ""
    ''' <summary>
    ''' Holds the most recent result of ConvertCodePageCh.
    ''' </summary>
    Private cpch As String
    ''' <summary>
    ''' Becomes True when a CODEPAGE line is read; nothing in the class sets it back to False.
    ''' </summary>
    Private CodePageSet As Boolean = False
    Public SpellingNumber As Integer = 0
    Public autoconnect As Integer = 0
    Public dontallowonlynumber As Boolean = False
    Public nosplitstream As Boolean = False
    Public regexaddspecial As Boolean = True
    Public EnableBackBuffer As Boolean = False
    ''' <summary>
    ''' Set together with ContextName by the CONTEXTNAME key.
    ''' </summary>
    Public bnfname As String = ""
    Public dctname As String = ""

    Public AudioSamplesLength As Long = 2000
    Public cvtcp(256) As String
    Private mHwnd As IntPtr

    Public BONUSIFLESSCONFIDENCE As Boolean = False
    ''' <summary>
    ''' Copied into checkrule of each REGEX entry at the moment that entry is read, so a BONUSVALUE
    ''' line affects only REGEX lines that come after it.
    ''' </summary>
    Public BonusValue As Integer = 1000
    Public CheckNumber As String = "§"

    Public ContextName As String
    Public Baserule As String = "<base>"
    Public RateMinLevel As Long = 1
    Public RateMaxLevel As Long = 100
    ''' <summary>
    ''' Command phrases collected from the INI in reading order. Duplicates are kept, and the list
    ''' is cleared by initStructureForINI.
    ''' </summary>
    Public ElencoSpecial As ArrayList
    Public Beep As ClBeep


    ''' <summary>
    ''' True once a Temp licence has been accepted; a Light or Full licence resets it.
    ''' </summary>
    Public Function LicenceIsTemp() As Boolean
        Return Me.m_lictmp
    End Function
    ''' <summary>
    ''' True once a Light licence has been accepted; a Full licence resets it.
    ''' </summary>
    Public Function LicenceIsLight() As Boolean
        Return Me.m_liclight
    End Function
    'In questa variabile sono inserite tutte le dll relative ai device applicativi 
    Public Class mDeviceDllList
        Inherits System.Collections.ArrayList

        ''' <summary>
        ''' Returns the first entry that begins with name, or "" if none does. For entries
        ''' "scanner.dll" and "scale.dll", GetByName("sca") returns "scanner.dll". With an empty
        ''' name every entry matches, so the first entry is returned, or "" if the list is empty.
        ''' </summary>
        Public Function GetByName(ByVal name As String) As String
            Dim cont As Integer
            Dim cont_device As Integer = 0
            ' The counter runs from 1, so cont_device stays 0 when nothing matches and holds the
            ' 1-based position of the match otherwise.
            For cont = 1 To Me.Count
                If Microsoft.VisualBasic.Left(CType(Me(cont - 1), String), Microsoft.VisualBasic.Len(name)) = name Then
                    cont_device = cont
                    Exit For
                End If
            Next
            If cont_device > 0 Then
                Return CType(Me(cont_device - 1), String)
            Else
                Return ""
            End If
        End Function
    End Class
    ''' <summary>
    ''' Created only by initStructureForINI; DEVICE lines read before that call fail and make
    ''' CheckLinea return False.
    ''' </summary>
    Friend DeviceDLLList As mDeviceDllList
    'In questa variabile sono inserite tutte le dll relative alle ROM proprietarie 
    Public Class mCustomDllList
        Inherits System.Collections.ArrayList

        ''' <summary>
        ''' Same prefix search as mDeviceDllList.GetByName, over the values of keys starting with
        ''' CUSTOM.
        ''' </summary>
        Public Function GetByName(ByVal name As String) As String
            Dim cont As Integer
            Dim cont_device As Integer = 0
            For cont = 1 To Me.Count
                If Microsoft.VisualBasic.Left(CType(Me(cont - 1), String), Microsoft.VisualBasic.Len(name)) = name Then
                    cont_device = cont
                    Exit For
                End If
            Next
            If cont_device > 0 Then
                Return CType(Me(cont_device - 1), String)
            Else
                Return ""
            End If
        End Function
    End Class
    ''' <summary>
    ''' Created only by initStructureForINI and filled by CUSTOM lines.
    ''' </summary>
    Friend CustomDllList As mCustomDllList
    ''' <summary>
    ''' Filled by WORD lines; initStructureForINI clears it in place.
    ''' </summary>
    Friend Remapping As Answers
    ''' <summary>
    ''' Filled by REGEX, RERUCH and REGRUL lines, in file order.
    ''' </summary>
    Friend RegularyExpressions As Regexes
    ''' <summary>
    ''' Creates only Beep and ElencoSpecial. Remapping, the regex list and the DLL lists come from
    ''' initStructureForINI, which must run before LoadFromINI or CheckLinea handle the keys that
    ''' fill them.
    ''' </summary>
    Protected Friend Sub New(ByVal hWnd As IntPtr)
        mHwnd = hWnd
        Beep = New ClBeep
        ElencoSpecial = New ArrayList
    End Sub
    ''' <summary>
    ''' Plays the notification sound from a wave file held in memory, or the system beep when no
    ''' file has been set; the Beep flag turns it on or off.
    ''' </summary>
    Public Class ClBeep
        Const SND_FILENAME = &H20000
        ''' <summary>
        ''' PlaySound is declared twice: once taking a path string and once taking a byte array, so
        ''' a whole wave file loaded into memory can be passed directly.
        ''' </summary>
        Private Declare Function PlaySound Lib "coredll.dll" Alias "PlaySound" (ByVal lpszSoundName As String, ByVal hModule As Int32, ByVal dwFlags As Int32) As Int32
        Private Declare Function PlaySoundPtr Lib "coredll.dll" Alias "PlaySound" (ByVal arrByte() As Byte, ByVal hModule As Int32, ByVal dwFlags As Int32) As Int32
        Private m_beepwav As String = ""
        ''' <summary>
        ''' Holds the complete bytes of the wave file loaded by LoadWavFromDisk.
        ''' </summary>
        Private ptrWave() As Byte
        Public Beep As Boolean = False
        Public Property BEEPWAV() As String
            Get
                Return m_beepwav
            End Get
            Set(ByVal Value As String)
                Try

                    If m_beepwav <> "" Then
                        ' Passing no sound data to PlaySound stops any sound playing, before the
                        ' buffer it may be reading is replaced.
                        PlaySoundPtr(Nothing, Nothing, 5)
                    End If
                    m_beepwav = Value
                    ' The name is always placed under the folder returned by
                    ' VoceUtility.GetIpsmNew, so after the first assignment m_beepwav is never
                    ' empty and DoBeep plays ptrWave from then on.
                    m_beepwav = VoceUtility.GetIpsmNew() & "\" & m_beepwav
                    ' If the file cannot be read, the exception is swallowed and ptrWave keeps its
                    ' previous content.
                    LoadWavFromDisk(m_beepwav)
                Catch ex As Exception

                End Try
            End Set
        End Property
        ''' <summary>
        ''' Does nothing while the Beep flag is False; exceptions from playback are swallowed so
        ''' that a beep cannot interrupt the caller.
        ''' </summary>
        Public Sub DoBeep()
            Try
                If Me.Beep Then
                    If m_beepwav <> "" Then
                        PlaySoundPtr(Me.ptrWave, Nothing, 5)
                    Else
                        Interaction.Beep()
                    End If

                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Reads the whole file into ptrWave. Errors are ignored, so a missing file leaves the
        ''' earlier buffer, or Nothing, in place.
        ''' </summary>
        Private Sub LoadWavFromDisk(ByVal filename As String)
            Try
                Dim wavStream As Stream
                Dim reader As New StreamReader(filename)
                wavStream = reader.BaseStream
                ' ReDim takes an upper bound, so the array has one byte more than the file; the
                ' last byte stays zero.
                ReDim ptrWave(wavStream.Length)
                wavStream.Read(Me.ptrWave, 0, CInt(wavStream.Length))
                wavStream.Close()
                reader.Close()
            Catch ex As Exception

            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Cuts the last 12 characters off the assembly's CodeBase, so the result is its folder only
    ''' when the assembly file name and the separator before it total 12 characters.
    ''' </summary>
    Public ReadOnly Property VocePath() As String
        Get
            Dim PercorsoSource As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
            PercorsoSource = Left(PercorsoSource, PercorsoSource.Length - 12)
            Return PercorsoSource
        End Get
    End Property

    ''' <summary>
    ''' Reset to False by initStructureForINI; set to True again when a LICENCE line validates.
    ''' </summary>
    Public Property Licenced() As Boolean
        Get
            Return m_licenced
        End Get
        Set(ByVal Value As Boolean)
            m_licenced = Value
        End Set
    End Property


    ''' <summary>
    ''' Defaults to "&lt;start&gt;" after ResetValueToDefault, and is replaced by the STARTINGRULE
    ''' key.
    ''' </summary>
    Public Property StartingRule() As String
        Get
            StartingRule = mStartingRule
        End Get
        Set(ByVal Value As String)
            mStartingRule = Value
        End Set
    End Property
    Public Property StartingRegex() As String
        Get
            StartingRegex = mStartingRegex
        End Get
        Set(ByVal Value As String)
            mStartingRegex = Value
        End Set
    End Property

    Public Property DatFile() As String
        Get
            DatFile = mDatFile
        End Get
        Set(ByVal Value As String)

            mDatFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by the IP key, but only when the INI is read with justconnected False, so reloading
    ''' after a connection keeps the current endpoint.
    ''' </summary>
    Public Property remoteip() As String
        Get
            remoteip = mremoteip
        End Get
        Set(ByVal Value As String)
            mremoteip = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by the REPORT key under the same justconnected rule as remoteip.
    ''' </summary>
    Public Property remoteport() As String
        Get
            remoteport = mremoteport
        End Get
        Set(ByVal Value As String)
            mremoteport = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by the LOPORT key under the same justconnected rule as remoteip.
    ''' </summary>
    Public Property LocalPort() As String
        Get
            LocalPort = mLocalPort
        End Get
        Set(ByVal Value As String)
            mLocalPort = Value
        End Set
    End Property


    Public Property GrmName() As String
        Get
            GrmName = mgrmname
        End Get
        Set(ByVal Value As String)
            mgrmname = Value
        End Set
    End Property

    ''' <summary>
    ''' Set from SZPROFILE only when that file exists under Engine.FlashPath; otherwise it is
    ''' emptied.
    ''' </summary>
    Public Property SpaName() As String
        Get
            SpaName = mspaname
        End Get
        Set(ByVal Value As String)
            mspaname = Value
        End Set
    End Property
    Public Property tlw() As String
        Get
            tlw = mtlw
        End Get
        Set(ByVal Value As String)
            mtlw = Value
        End Set
    End Property

    Private mPerfLogInterval As Long = 0
    ''' <summary>
    ''' The first positive value starts LogPerf with the window handle and the larger of logtofile
    ''' and TCPlog. Later values, zero included, only update PerformanceLog.mytimer. Example:
    ''' logtofile 2 and TCPlog 3 give detail level 3. TCPLOG and LOGTOFILE must come before
    ''' PERFLOGINTERVAL in the file to count.
    ''' </summary>
    Public Property PerfLogInterval() As Long
        Get
            Return mPerfLogInterval
        End Get
        Set(ByVal Value As Long)
            Dim logDetail As Integer
            If mPerfLogInterval > 0 Then
                PerformanceLog.mytimer = Value
            Else
                If Value > 0 Then
                    If Me.logtofile >= Me.TCPlog Then logDetail = Me.logtofile
                    If Me.TCPlog > Me.logtofile Then logDetail = Me.TCPlog
                    LogPerf.StartLog(Value, mHwnd, logDetail)
                End If
            End If
            mPerfLogInterval = Value
        End Set
    End Property
#Region "Funzioni utili"
    ''' <summary>
    ''' Only the exact text "1" is True; "true", "yes" or "2" all give False.
    ''' </summary>
    Private Function cbol(ByVal valo As String) As Boolean
        If valo = "1" Then
            cbol = True
        Else
            cbol = False
        End If
    End Function

    ''' <summary>
    ''' Resets only these fields. Every other setting, such as Volume or StartingRegex, keeps its
    ''' value from an earlier load unless the new file sets it again.
    ''' </summary>
    Private Sub ResetValueToDefault()

        DatFile = ""
        remoteip = ""
        remoteport = ""
        LocalPort = ""
        GrmName = ""
        tlw = ""
        StartingRule = "<start>"
        SpaName = ""
        regexaddspecial = True

    End Sub

    ''' <summary>
    ''' Turns groups of three decimal digits into characters: "065066" becomes "AB". The input
    ''' length should be a multiple of three.
    ''' </summary>
    Private Function AsciiToStr(ByVal str As String) As String
        Dim cont As Int16
        Dim mystr As String = ""
        For cont = 1 To str.Length / 3
            mystr = mystr & Chr(CType(Mid(str, 1 + (cont - 1) * 3, 3), Integer))
        Next
        Return mystr
    End Function

    ''' <summary>
    ''' With a code page set, byte 32 maps to position 1, which is the space CheckLinea adds in
    ''' front of the configured text, and byte 33 maps to the first configured character. Bytes
    ''' below 32 map to "". Without a code page, the byte is returned as the character of the same
    ''' code.
    ''' </summary>
    Public Function ConvertCodePageCh(ByVal byt As Byte) As String
        If CodePageSet Then
            If byt > 31 Then
                byt = byt - 32
                cpch = Mid(codepage, byt + 1, 1)
            Else
                cpch = ""
            End If
        Else
            cpch = Chr(byt)
        End If
        Return cpch
    End Function
    ''' <summary>
    ''' With a code page set, a character of code n is replaced by the nth character of codepage,
    ''' counting the added leading space as the first. Without a code page, the string is returned
    ''' unchanged.
    ''' </summary>
    Public Function ConvertCodePage(ByVal str As String) As String
        If CodePageSet Then
            Dim cont As Integer
            Dim strappoggio As String = ""
            For cont = 1 To str.Length
                strappoggio &= Mid(codepage, Asc(Mid(str, cont, 1)), 1)
            Next
            Return strappoggio
        Else
            Return str
        End If
    End Function


#End Region

#Region "leggi parametri inizio"
    ''' <summary>
    ''' Appends a LICENCE line at the end of the INI file, so the licence is checked the next time
    ''' LoadFromINI reads the file. Any I/O error gives False.
    ''' </summary>
    Public Function addlicence(ByVal lic As String, ByVal inifile As String) As Boolean

        Try
            Dim fle As IO.StreamWriter
            Dim linea As String = "LICENCE=" & lic
            fle = IO.File.AppendText(inifile)
            fle.WriteLine(linea)
            fle.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles one INI line. It returns False when there is no "=", when a conversion or list
    ''' operation throws, or when a prefixed entry has no dash. Every other line returns True,
    ''' including ones with an empty value or an unknown key. Only the first "=" splits the line, so
    ''' the value may contain more of them.
    ''' </summary>
    Public Function CheckLinea(ByVal linea As String, ByVal justconnected As Boolean) As Boolean
        Dim chiave As String
        Try
            Dim valore As String
            Dim whereisegual As Integer = InStr(linea, "=")
            apppath = VocePath()
            If whereisegual > 0 Then
                ' The key is trimmed and upper-cased, so " volume = 80" sets Volume to 80.
                chiave = Left(linea, whereisegual - 1).Trim.ToUpper
                valore = linea.Substring(whereisegual).Trim
                CheckLinea = True
                ' An empty value leaves the current setting unchanged and still counts as success.
                If valore = "" Then
                    Exit Function
                End If
                ' Named keys are tested before the prefix checks in Case Else, so REGEXADDSPECIAL
                ' and REGEX_CHECK_ONLY_BEST_RESULT never create regex entries. A repeated scalar
                ' key keeps its last value; keys that add to lists add once per line. CInt and
                ' CType throw on non-numeric text, while Val reads such text as 0.
                Select Case chiave
                    Case "RUNASRATSTARTUP"
                        Me.RunAsrAtStartup = cbol(valore)
                    Case "RDP"
                        Me.Rdp = cbol(valore)
                    ' Keys that are spoken commands also go into ElencoSpecial, which
                    ' initStructureForINI clears before each load.
                    Case "RESTARTTSWORD"
                        Me.RestartTTSWord = valore
                        Me.ElencoSpecial.Add(valore)
                    Case "STOPPROFILE"
                        Me.StopProfile = CInt(valore)
                    Case "LOGPATH"
                    Case "LH_CTX_PARAM_ACCURACY"
                        Me.voceLH_CTX_PARAM_ACCURACY = CInt(valore)
                    Case "LH_CTX_PARAM_MAXNBEST_SECONDPASS"
                        Me.voceLH_CTX_PARAM_MAXNBEST_SECONDPASS = CInt(valore)
                    Case "LH_CTX_PARAM_TSILENCE"
                        Me.voceLH_CTX_PARAM_TSILENCE = CInt(valore)
                    Case "LH_CTX_PARAM_TSILENCE_FX"
                        Me.voceLH_CTX_PARAM_TSILENCE_FX = CInt(valore)
                    Case "LH_FX_PARAM_ABSOLUTE_THRESHOLD"
                        Me.voceLH_FX_PARAM_ABSOLUTE_THRESHOLD = CInt(valore)
                    Case "LH_FX_PARAM_MINSPEECH"
                        Me.voceLH_FX_PARAM_MINSPEECH = CInt(valore)
                    Case "LH_REC_PARAM_GARBAGE"
                        Me.voceLH_REC_PARAM_GARBAGE = CInt(valore)
                    Case "LH_CTX_PARAM_MAXNBEST"
                        Me.voceLH_CTX_PARAM_MAXNBEST = CInt(valore)
                    Case "LH_REC_PARAM_FIRSTPASS_DISTAPPROX"
                        Me.voceLH_REC_PARAM_FIRSTPASS_DISTAPPROX = CInt(valore)
                    Case "ALLOW_REJECTED_RESULT"
                        ALLOW_REJECTED_RESULT = cbol(valore)
                    Case "REGEX_CHECK_ONLY_BEST_RESULT"
                        ' CType accepts "True" or "False" as well as numbers, unlike cbol, so
                        ' "true" sets this field to True but would give False for the keys read
                        ' with cbol.
                        REGEX_CHECK_ONLY_BEST_RESULT = CType(valore, Boolean)
                    Case "PERFLOGINTERVAL"
                        ' Assigned through the property, so a positive value can start performance
                        ' logging at this point in the file.
                        Me.PerfLogInterval = CType(valore, Long)
                    Case "RECONNECTEDSTR"
                        Me.RECONNECTEDSTR = valore
                    Case "DISCONNECTSTR"
                        Me.DISCONNECTSTR = valore
                    Case "DISCONNECT_REPEAT_TIME"
                        Me.DISCONNECT_REPEAT_TIME = CType(valore, Long)
                    Case "NUMOFBUFFER"
                        Me.NUMOFBUFFER = CInt(valore)
                    Case "TRAININGCONFIDENCE"
                        Me.TRAININGCONFIDENCE = CInt(valore)
                    Case "RULETOREGEX"
                        Me.RULETOREGEX = cbol(valore)
                    Case "REMAPFIRSTMATCH"
                        Me.RemapFirstMatch = cbol(valore)
                    Case "RECOGNIZEONLYFIRSTUTTERANCE"
                        Me.RecognizeOnlyFirstUtterance = cbol(valore)
                    Case "LOCKKEYBOARD"
                        Me.LockKeyboard = cbol(valore)
                    Case "PRIORITY"
                        Me.PriorityValue = CInt(valore)
                    Case "PRIORITY_DURINGTTS"
                        Me.PRIORITY_DURINGTTS = CInt(valore)
                    Case "QUANTUM"
                        Me.QuantumValue = CInt(valore)
                    Case "CODEPAGE"
                        CodePageSet = True
                        ' The leading space makes position 1 of codepage stand for byte 32 in
                        ' ConvertCodePageCh.
                        codepage = " " & valore
                    Case "LANDSCAPE"
                        Me.landscape = cbol(valore)
                    Case "E2ATABLE"
                        Me.m_e2a = valore
                        ' Rebuilds the socket's array at once from the new table text.
                        Engine.Instance.SOCKET.CreaE2AArray(Me.m_e2a)
                    Case "STRTED"
                        Me.strted = cbol(valore)
                    Case "STARTINGRULE"
                        Me.StartingRule = valore
                    Case "DATFILE"
                        Me.DatFile = valore
                    Case "IP"
                        If Not justconnected Then Me.remoteip = valore
                    Case "REPORT"
                        If Not justconnected Then Me.remoteport = valore
                    Case "LOPORT"
                        If Not justconnected Then Me.LocalPort = valore
                    Case "DCTNAME"
                        Dim percorso As String
                        ' The dictionary name is kept only if the file exists under
                        ' Engine.FlashPath; otherwise it is emptied.
                        percorso = Engine.FlashPath & "\" & valore
                        If IO.File.Exists(percorso) Then
                            Me.dctname = valore
                        Else
                            Me.dctname = ""
                        End If
                    Case "TLW"
                        Me.tlw = valore
                    Case "STARTINGREGEX"
                        Me.StartingRegex = valore
                    Case "AMPLIFY"
                        Me.Amplify = Val(valore)
                    Case "VOLUME"
                        Me.Volume = CInt(Val(valore))
                    Case "RATE"
                        Me.Rate = CInt(Val(valore))
                    Case "RATEMINLEVEL"
                        Me.RateMinLevel = CLng(Val(valore))
                        ' Clamped so that the lower rate bound is at least 1; "RATEMINLEVEL=0"
                        ' becomes 1.
                        If Me.RateMinLevel < 1 Then Me.RateMinLevel = 1
                    Case "RATEMAXLEVEL"
                        Me.RateMaxLevel = CLng(Val(valore))
                        ' Clamped so that the upper rate bound is at most 100.
                        If Me.RateMaxLevel > 100 Then Me.RateMaxLevel = 100
                    Case "AUTOENTER"
                        Me.autoenter = cbol(valore)
                    Case "CONFIDENCE"
                        Me.Conf = CInt(Val(valore))
                    Case "CONFUSTHRES"
                        Me.ConfThres = CInt(Val(valore))
                    Case "TIMEOUT"
                        Me.timeout = CInt(Val(valore))
                    Case "FTPADDR"
                        Me.FTPADDR = valore
                    Case "FTPUSR"
                        Me.FTPUSR = valore
                    Case "FTPPWD"
                        Me.FTPPWD = valore
                    Case "SZPROFILE"
                        Dim percorso As String
                        percorso = Engine.FlashPath & "\" & valore
                        If IO.File.Exists(percorso) Then
                            Me.SpaName = valore
                        Else
                            Me.SpaName = ""
                        End If
                    Case "HTTP"
                        Me.http = cbol(valore)
                    Case "SHELLPROGRAM"
                        Me.SHELLPROGRAM = valore
                    Case "SHELLPARAMETER"
                        Me.SHELLPARAMETER = valore
                    Case "WRMPARAMETER"
                        Me.WRMPARAMETER = valore
                    Case "WRMPROGRAM"
                        Me.WRMPROGRAM = valore
                    Case "WRMCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.WRMCMD = valore
                    Case "WRMCMDASK"
                        Me.WRMCMDASK = valore
                    Case "SAMPLERECSTR"
                        Me.SAMPLERECSTR = valore
                    Case "SAMPLERECCMD"
                        Me.SAMPLERECCMD = valore
                    Case "AUDIOSAMPLESLENGTH"
                        Me.AudioSamplesLength = CLng(Val(valore))
                    Case "VOCESTARTED"
                        Me.vocestarted = valore
                    Case "ADAPTATIONSTARTCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.ADAPTATIONSTARTCMD = valore
                    Case "ADAPTATIONSTOPCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.ADAPTATIONSTOPCMD = valore
                    Case "ADAPTATIONSTARTSTR"
                        Me.ADAPTATIONSTARTSTR = valore
                    Case "ADAPTATIONSTOPSTR"
                        Me.ADAPTATIONSTOPSTR = valore
                    Case "VOLUMEUPCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.VOLUMEUPCMD = valore
                    Case "VOLUMEDOWNCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.VOLUMEDOWNCMD = valore
                    Case "RATEUPCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.RATEUPCMD = valore
                    Case "RATEDOWNCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.RATEDOWNCMD = valore
                    Case "AMPLIFYUPCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.AMPLIFYUPCMD = valore
                    Case "AMPLIFYDOWNCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.AMPLIFYDOWNCMD = valore
                    Case "WRMSTR"
                        Me.WRMSTR = valore
                    Case "AMPLIFYUPSTR"
                        Me.AMPLIFYUPSTR = valore
                    Case "AMPLIFYDOWNSTR"
                        Me.AMPLIFYDOWNSTR = valore
                    Case "VOLUMEUPSTR"
                        Me.VOLUMEUPSTR = valore
                    Case "VOLUMEDOWNSTR"
                        Me.VOLUMEDOWNSTR = valore
                    Case "RATEUPSTR"
                        Me.RATEUPSTR = valore
                    Case "RATEDOWNSTR"
                        Me.RATEDOWNSTR = valore
                    Case "TRAININGENDWORD"
                        Me.TRAININGENDWORD = valore
                    Case "BEEPWAV"
                        Me.Beep.BEEPWAV = valore
                    Case "BATTERYWARNING"
                        Me.BatteryWarning = valore
                    Case "BATTERYLEVEL"
                        Me.BatteryLevel = CInt(Val(valore))
                    Case "MAKECALLCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.MAKECALLCMD = valore
                    Case "CANCELCALLCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.CANCELCALLCMD = valore
                    Case "ANSWERCALLSTR"
                        Me.ANSWERCALLSTR = valore
                    Case "ASKFORNUMBERSTR"
                        Me.ASKFORNUMBERSTR = valore
                    Case "VOIP"
                        Me.voip = cbol(valore)
                    Case "ENGINE_CONNECTED"
                        Me.ENGINE_CONNECTED = cbol(valore)
                    Case "FULLDUPLEX"
                        Me.fullDupleax = cbol(valore)
                    Case "SHADOW"
                        Me.shadow = cbol(valore)
                    Case "CONTROL"
                        Me.control = cbol(valore)
                    Case "KEEPALIVE"
                        Me.KeepAlive = cbol(valore)
                    Case "KEEPALIVESTRING"
                        Me.KeepAliveString = valore
                    Case "KEEPALIVETIME"
                        Me.KeepAliveTime = CType(valore, Long)
                    Case "BEEP"
                        Me.Beep.Beep = cbol(valore)
                    Case "EBCDIC"
                        Me.ebcdic = cbol(valore)
                        Engine.Instance.SOCKET.CreaE2AArray(Me.m_e2a)

                    Case "KEYBBUF"
                        Me.keybbuf = cbol(valore)
                    Case "STARTSPEAK"
                        ' The value is written as three-digit character codes and decoded by
                        ' AsciiToStr.
                        Me.STARTSPEAK = AsciiToStr(valore)
                    Case "STOPSPEAK"
                        Me.STOPSPEAK = AsciiToStr(valore)
                    Case "REPEATSTR"
                        Me.REPEATSTR = valore
                    Case "MUTESTR"
                        Me.ElencoSpecial.Add(valore)
                        Me.MUTESTR = valore
                    Case "MICSTRON"
                        Me.ElencoSpecial.Add(valore)

                        Me.MICSTRON = valore
                    Case "MICSTROFF"
                        Me.ElencoSpecial.Add(valore)
                        Me.MICSTROFF = valore
                    Case "MUTEONPHRASE"
                        Me.MUTEONPHRASE = valore
                    Case "MUTEOFFWARNING"
                        Me.MUTEOFFWARNING = valore
                    Case "MUTEOFFPHRASE"
                        Me.MUTEOFFPHRASE = valore
                    Case "WHATCANISAY"
                        Me.WHATCANISAY = valore
                    Case "CONFIRMPHRASE"
                        Me.CONFIRMPHRASE = valore
                    Case "REPEATANSWERYES"
                        Me.ElencoSpecial.Add(valore)
                        Me.REPEATANSWERYES = valore
                    Case "TRAININGSTART"
                        Me.TRAININGSTART = valore
                    Case "TRAININGSAYWORD"
                        Me.TRAININGSAYWORD = valore
                    Case "TRAININGPLEASEREPEAT"
                        Me.TRAININGPLEASEREPEAT = valore
                    Case "TRAININGEND"
                        Me.TRAININGEND = valore
                    Case "REPEATANSWERNO"
                        Me.ElencoSpecial.Add(valore)
                        Me.REPEATANSWERNO = valore
                    Case "DIALLCMD"
                        Me.ElencoSpecial.Add(valore)
                        Me.DIALLCMD = valore
                    Case "TTSESC"

                        ' Val reads the leading number of the value, and Chr turns that code into
                        ' the escape character used for TTS.
                        Me.ESCTTS = Chr(Val(valore))
                    Case "ENGINEPAR"
                        Me.ENGINEPAR = cbol(valore)
                    Case "VOIPSTRREALM"
                        Me.VOIPSTRREALM = valore
                    Case "VOIPFILECONFIG"
                        Me.VOIPFILECONFIG = valore
                    Case "HANGUPSTR"
                        Me.HANGUPSTR = valore
                    Case "ERRORVOIP"
                        Me.ERRORVOIP = valore
                    Case "TCPLOG"
                        TCPlog = CInt(Val(valore))
                        VoceUtility.LogToTcp = CInt(valore)
                    Case "LOGTOFILE"
                        logtofile = CInt(valore)
                        VoceUtility.LogToFile = CInt(valore)
                    Case "SPELLINGNUMBER"
                        Me.SpellingNumber = CInt(Val(valore))
                    Case "AUTOCONNECT"
                        Me.autoconnect = CInt(valore)
                    Case "DONTALLOWONLYNUMBER"
                        Me.dontallowonlynumber = cbol(valore)
                    Case "NOSPLITSTREAM"
                        Me.nosplitstream = cbol(valore)
                    Case "REGEXADDSPECIAL"
                        Me.regexaddspecial = cbol(valore)
                    Case "ENABLEBACKBUFFER"
                        Me.EnableBackBuffer = cbol(valore)
                    Case "BONUSVALUE"
                        BonusValue = CInt(valore)
                    ' One key fills both the context name and the grammar name.
                    Case "CONTEXTNAME"
                        ContextName = valore
                        bnfname = valore
                    Case Else
                        ' A key beginning with LICENCE is checked only while IniLicence is empty.
                        ' The first line that validates fills IniLicence and blocks the later
                        ' ones. A line that validates as None leaves IniLicence empty, so the next
                        ' LICENCE line is tried.
                        If Microsoft.VisualBasic.Left(chiave, 7) = "LICENCE" And Me.IniLicence = "" Then
                            Dim validator As New SerialNumber
                            Dim tip As TypeLicence = validator.chkSerialNumber(valore)
                            Select Case tip
                                Case TypeLicence.None
                                    'La licenza non è buona
                                Case TypeLicence.Temp

                                    ' Temp is taken only if no Light or Full licence is recorded.
                                    If Not (Me.type_licence = TypeLicence.Light) And _
                                            Not (Me.type_licence = TypeLicence.Full) Then
                                        Me.IniLicence = valore
                                        Me.type_licence = tip
                                        Me.m_licenced = True
                                        Me.m_lictmp = True
                                    End If
                                Case TypeLicence.Light
                                    If Not (Me.type_licence = TypeLicence.Full) Then
                                        Me.IniLicence = valore
                                        Me.type_licence = tip
                                        Me.m_licenced = True
                                        Me.m_liclight = True
                                        Me.m_lictmp = False
                                    End If
                                Case TypeLicence.Full
                                    Me.IniLicence = valore
                                    Me.type_licence = tip
                                    Me.m_licenced = True
                                    Me.m_liclight = False
                                    Me.m_lictmp = False
                            End Select
                        End If
                        ' The prefix checks below are separate If blocks, and each looks at the
                        ' start of the key. DEVICE1 and DEVICE2, for example, both add to the
                        ' list.
                        If Microsoft.VisualBasic.Left(chiave, 6) = "DEVICE" Then
                            DeviceDLLList.Add(valore)
                        End If
                        If Microsoft.VisualBasic.Left(chiave, 6) = "CUSTOM" Then
                            CustomDllList.Add(valore)
                        End If
                        ' REGEX format is name-pattern, split at the first dash, so the pattern
                        ' may itself contain dashes.
                        If Microsoft.VisualBasic.Left(chiave, 5) = "REGEX" Then
                            Dim whereindash As Integer = InStr(valore, "-")
                            If whereindash <= 0 Then Return False
                            Dim reg As New Regex
                            reg.name = Left(valore, whereindash - 1)
                            ' Takes BonusValue as it stands when this line is read.
                            reg.checkrule = BonusValue
                            reg.regex = Mid(valore, whereindash + 1)
                            reg.ActiveBoth = False
                            RegularyExpressions.Add(reg)
                        End If
                        ' RERUCH format is name-rule-number-pattern: "n1-<cmd>-500-^go$" gives
                        ' name "n1", rule "<cmd>", checkrule 500 and regex "^go$". If the second
                        ' or third dash is missing, Left gets a negative length and throws, and
                        ' the outer Catch returns False.
                        If Microsoft.VisualBasic.Left(chiave, 6) = "RERUCH" Then


                            Dim whereindash As Integer = InStr(valore, "-")
                            If whereindash <= 0 Then Return False
                            Dim ret As New Regex
                            ret.name = Microsoft.VisualBasic.Left(valore, whereindash - 1)

                            Dim subvalore As String = Mid(valore, whereindash + 1)
                            whereindash = InStr(subvalore, "-")

                            ret.rule = Microsoft.VisualBasic.Left(subvalore, whereindash - 1)

                            subvalore = Mid(subvalore, whereindash + 1)
                            whereindash = InStr(subvalore, "-")
                            ' A non-numeric third field throws here, and the entry is not added.
                            ret.checkrule = CType(Microsoft.VisualBasic.Left(subvalore, whereindash - 1), Integer)


                            ret.regex = Mid(subvalore, whereindash + 1)
                            ret.ActiveBoth = True
                            RegularyExpressions.Add(ret)

                        End If
                        ' REGRUL format is name-rule-pattern, with the same dash splitting as
                        ' RERUCH but without the number.
                        If Microsoft.VisualBasic.Left(chiave, 6) = "REGRUL" Then
                            Dim whereindash As Integer = InStr(valore, "-")
                            If whereindash <= 0 Then Return False
                            Dim ret As New Regex
                            ret.name = Microsoft.VisualBasic.Left(valore, whereindash - 1)

                            Dim subvalore As String = Mid(valore, whereindash + 1)
                            whereindash = InStr(subvalore, "-")

                            ret.rule = Microsoft.VisualBasic.Left(subvalore, whereindash - 1)
                            ret.regex = Mid(subvalore, whereindash + 1)
                            ret.ActiveBoth = True
                            RegularyExpressions.Add(ret)
                        End If
                        ' TTSREGEX splits at the first "---": "a---b" gives CheckRule "a" and
                        ' ReplaceString "b".
                        If Microsoft.VisualBasic.Left(chiave, 8) = "TTSREGEX" Then
                            Dim whereindash As Integer = InStr(valore, "---")
                            If whereindash <= 0 Then Return False
                            Dim re As New RegexTTS
                            re.CheckRule = Microsoft.VisualBasic.Left(valore, whereindash - 1)
                            re.ReplaceString = Mid(valore, whereindash + 3)
                            Me.myRegexTTS.Add(re)
                        End If
                        ' WORD format is from-codes, with optional flag characters at the end.
                        ' They are removed from the right in the order #, ?, %, so combined flags
                        ' must be written as "%?#". Example: "si-083073#" gives Wordfrom "si" with
                        ' AutoEnter set, and WordTo is AsciiToStr("083073").
                        If Microsoft.VisualBasic.Left(chiave, 4) = "WORD" Then
                            Dim whereindash As Integer = InStr(valore, "-")
                            If whereindash <= 0 Then Return False
                            Dim appo As Answer = New Answer
                            appo.Wordfrom = Microsoft.VisualBasic.Left(valore, whereindash - 1)
                            ' Wordfrom has already been taken from the part before the dash, so
                            ' removing flag characters from valore changes only the replacement
                            ' part.
                            If Microsoft.VisualBasic.Right(valore, 1) = "#" Then
                                valore = Microsoft.VisualBasic.Left(valore, valore.Length - 1)
                                appo.AutoEnter = True
                            End If
                            If Microsoft.VisualBasic.Right(valore, 1) = "?" Then
                                valore = Microsoft.VisualBasic.Left(valore, valore.Length - 1)
                                appo.ASKConfirm = True
                            End If
                            If Microsoft.VisualBasic.Right(valore, 1) = "%" Then
                                valore = Microsoft.VisualBasic.Left(valore, valore.Length - 1)
                                appo.NoAutoenter = True
                            End If
                            appo.WordTo = AsciiToStr(Mid(valore, whereindash + 1))
                            Remapping.Add(appo)
                        End If
                        ' REMAP keys are recognised but do not change anything.
                        If Microsoft.VisualBasic.Left(chiave, 5) = "REMAP" Then
                        End If
                End Select
            Else
                ' A line without "=" (blank lines and comments included) returns False without
                ' changing anything.
                Return False
            End If
        Catch
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Passes the request on to a new MacAddress object.
    ''' </summary>
    Public Function MacAddress() As Byte()
        Dim mac As New MacAddress
        Return mac.GetMacAddress
    End Function

    ''' <summary>
    ''' Prepares the collections for a fresh load. Remapping, ElencoSpecial and the regex and DLL
    ''' lists are reused and cleared rather than replaced, so references held elsewhere keep seeing
    ''' the current content. Myanswer and myRegexTTS are always new objects.
    ''' </summary>
    Public Sub initStructureForINI()
        Myanswer = New Answers
        Myanswer.Clear()
        If Remapping Is Nothing Then
            Remapping = New Answers
        Else
            Remapping.Clear()
        End If
        myRegexTTS = New RegexTTS_list
        myRegexTTS.Clear()
        ElencoSpecial.Clear()
        _mlistregexspecial = ""
        ' Only RegularyExpressions is tested, because the three lists are always created together
        ' here.
        If RegularyExpressions Is Nothing Then
            RegularyExpressions = New Regexes
            DeviceDLLList = New mDeviceDllList
            CustomDllList = New mCustomDllList
        Else
            RegularyExpressions.Clear()
            DeviceDLLList.Clear()
            CustomDllList.Clear()
        End If
        ' Only the Licenced flag is cleared; IniLicence, the licence type and the Temp/Light flags
        ' keep their values.
        Me.Licenced = False
        ResetValueToDefault()

    End Sub
    ''' <summary>
    ''' Requires initStructureForINI to have been called first. A bad line is logged or skipped and
    ''' the load continues, so AllOK only means the file was found and read. JustConnected is passed
    ''' to every line to protect the connection settings.
    ''' </summary>
    Public Function LoadFromINI(ByVal iniFile As String, ByVal JustConnected As Boolean) As VoceError
        VoceUtility.addtolog("DLL - LoadFromINI " & iniFile, LogType.LogData)
        Dim cont As Integer
        Try
            If IO.File.Exists(iniFile) Then
                Dim DatoLetto As String
                ' ISO-8859-1: each byte is the character of the same code, so "+" stays a plus sign.
                Dim fle As New StreamReader(iniFile, Encoding.GetEncoding(28591))
                DatoLetto = fle.ReadToEnd
                ' On this String.Split call, vbCrLf is turned into its first character, so only
                ' the carriage return splits lines. The line feed left at the start of each
                ' following line is removed by the Trim calls in CheckLinea.
                Dim LineeFile() As String = DatoLetto.Split(vbCrLf)
                For cont = 1 To LineeFile.Length
                    Try
                        ' The Boolean result is not checked; a failing line is simply skipped.
                        Me.CheckLinea(LineeFile(cont - 1), JustConnected)
                    Catch ex As Exception
                        VoceUtility.addtolog("LoadFromINi - " & ex.ToString, LogType.ErrorData)
                    End Try
                Next
                fle.Close()
                mLastError = VoceError.AllOK
                Return LastError
            Else
                mLastError = VoceError.ParameterFileNotExist
                Return LastError
            End If
        Catch ex As Exception
            mLastError = VoceError.ParameterGeneralError
            Return LastError
        End Try

    End Function
    ''' <summary>
    ''' Set by LoadFromINI to AllOK, ParameterFileNotExist or ParameterGeneralError; callers may
    ''' also assign it.
    ''' </summary>
    Public Property LastError() As VoceError
        Get
            Return mLastError
        End Get
        Set(ByVal Value As VoceError)
            mLastError = Value
        End Set
    End Property
#End Region

End Class
