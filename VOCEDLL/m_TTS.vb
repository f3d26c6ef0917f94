' Drives a native text-to-speech library through P/Invoke and queues sentences while one is being
' spoken. SpeakUp speaks at once when idle and otherwise enqueues the phrase. SpeakEnded raises
' TTSStopped and, unless a handler marks it processed, dequeues and speaks the next sentence.
' Before it reaches the engine, each phrase gets volume and rate escape tags and is rewritten by
' the configured regex rules. Memory holds helpers that allocate and free native local memory and
' copy strings into it.
Imports System.Runtime.InteropServices

Public Class m_TTS
    ''' <summary>
    ''' A queued phrase. Phrases with echo set are never recorded as the last spoken phrase.
    ''' </summary>
    Private Structure Sentence
        Public str As String
        Public echo As Boolean
    End Structure
    Private Class SpeaksAccodati
        Inherits Queue
    End Class
    ''' <summary>
    ''' A handler that sets processed to True suppresses the default action: speaking vocestarted on
    ''' start, or dequeuing the next sentence on stop.
    ''' </summary>
    Public Event TTSStarted(ByRef processed As Boolean)
    Public Event TTSStopped(ByRef processed As Boolean)
    Dim m_hwnd As IntPtr
    Private m_lastspoken As String
    Dim m_par As Parameter
    Dim ret As VoceError
    Dim m_spkaccodati As SpeaksAccodati
    Dim licenceok As StringPtrAnsi
    ''' <summary>
    ''' Set True just before each native speak call and cleared by SpeakEnded, StopAllSpeaking and
    ''' SpeakUPImmediately; while it is True, SpeakUp enqueues instead of speaking.
    ''' </summary>
    Public m_isspeaking As Boolean
    Public WaitingForStop As Boolean = False
    Private Declare Function InitializeTTS Lib "vo-ce.dll" (ByVal hMem As IntPtr, ByVal Str As StringPtr, ByVal FullDuple As Integer) As Integer
    Private Declare Function UninitializeTTS Lib "vo-ce.dll" (ByVal hMem As IntPtr) As Integer
    Private Declare Function SpeakTTS Lib "vo-ce.dll" (ByVal hMem As IntPtr, ByVal Str As StringPtrAnsi, ByVal lenstr As Integer, ByVal licence As StringPtrAnsi) As Integer
    Private Declare Function SpeakTTSUnicode Lib "vo-ce.dll" (ByVal hMem As IntPtr, ByVal Str As StringPtr, ByVal lenstr As Integer, ByVal licence As StringPtrAnsi, ByVal PRIORITY_DURINGTTS As Integer) As Integer
    Private Declare Function StopSpeaking Lib "vo-ce.dll" (ByVal hMem As IntPtr) As Integer
    ''' <summary>
    ''' The licence string is converted here and converted again in Initialize.
    ''' </summary>
    Protected Friend Sub New(ByVal hwnd As IntPtr, ByRef par As Parameter)
        m_hwnd = hwnd
        m_par = par
        m_spkaccodati = New SpeaksAccodati
        m_spkaccodati.Clear()
        licenceok = StrToPtr(par.INILicence)
    End Sub
    Property LastSpoken() As String
        Get
            Return m_lastspoken
        End Get
        Set(ByVal value As String)
            m_lastspoken = value
        End Set
    End Property
    Public ReadOnly Property Accodati() As Boolean 'torna True se ci sono sentences in attesa da leggere
        Get
            If m_spkaccodati.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' The dequeued sentence goes back through SpeakUp. Called from SpeakEnded, m_isspeaking is
    ''' already False, so it is spoken; called while speaking, it is enqueued again at the tail.
    ''' </summary>
    Public Function SpeakNext() As Boolean
        If m_spkaccodati.Count > 0 Then
            Dim DumStr As String = "DLL - TTS SpeakNext " & m_spkaccodati.Count.ToString
            addtolog(DumStr, LogType.LogData)
            Dim s As Sentence = CType(m_spkaccodati.Dequeue, Sentence)
            SpeakUp(s.str, s.echo)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Called by the Engine when the speech engine reports the end of a sentence.
    ''' </summary>
    Friend Sub SpeakEnded()
        m_isspeaking = False
        Dim processed As Boolean
        RaiseEvent TTSStopped(processed)
        If processed = False Then SpeakNext()
    End Sub
    ''' <summary>
    ''' fullDupleax becomes 1 or 0 for the engine. TTSStarted is raised whatever InitializeTTS
    ''' returned, and an unprocessed start speaks vocestarted if it is not empty.
    ''' </summary>
    Public Function Initialize(ByVal TLW As String) As VoceError
        Dim StrPtr As New StringPtr(TLW)

        licenceok = StrToPtr(m_par.INILicence)
        m_isspeaking = False
        Dim FullDuple As Integer
        If m_par.fullDupleax Then
            FullDuple = 1
        Else
            FullDuple = 0
        End If
        ret = InitializeTTS(m_hwnd, StrPtr, FullDuple)
        Dim processed As Boolean
        RaiseEvent TTSStarted(processed)
        If processed = False Then
            If m_par.vocestarted <> "" Then SpeakUp(m_par.vocestarted, False)
        End If
        Dim DumStr As String = "DLL - TTS Initialize " & ret.ToString
        addtolog(DumStr, LogType.LogData)
        Return ret
    End Function
    ''' <summary>
    ''' Replays the last non-echo phrase; if it is empty or only whitespace, the result is
    ''' VOCE_TTS_EMPTY_STRING.
    ''' </summary>
    Public Function Repeat()
        Return SpeakUp(Me.m_lastspoken, False)
    End Function
    Public Function SpeakUp(ByVal phrase As String) As VoceError
        Return SpeakUp(phrase, False)
    End Function
    Public Sub ClearQueue()
        m_spkaccodati.Clear()
    End Sub
    ''' <summary>
    ''' Clears the queue and stops the engine before marking it idle, so the new phrase is spoken at
    ''' once instead of being enqueued behind others.
    ''' </summary>
    Public Function SpeakUPImmediately(ByVal phrase As String, ByVal echo As Boolean) As VoceError
        Dim dumStr As String
        dumStr = "DLL - TTS SpeakUPImmediately Start " & phrase
        addtolog(dumStr, LogType.LogData)
        ClearQueue()
        stopspeak()
        m_isspeaking = False
        Return SpeakUp(phrase, echo)
    End Function
    ''' <summary>
    ''' A whitespace-only phrase is rejected. For example, while "A" is playing, SpeakUp("B")
    ''' returns TTS_SentenceEnqued and "B" waits for SpeakEnded.
    ''' </summary>
    Public Function SpeakUp(ByVal phrase As String, ByVal echo As Boolean) As VoceError
        Dim parsedphrase As String
        Dim DumStr As String
        Dim ret As VoceError
        DumStr = "DLL - TTS SpeakUp Start " & phrase
        addtolog(DumStr, LogType.MasterLogDataTTS)
        If Trim(phrase) = "" Then
            ret = VoceError.VOCE_TTS_EMPTY_STRING
            Return ret
        End If

        If m_isspeaking Then
            DumStr = "DLL - TTS SpeakUp IsSpeaking"
            addtolog(DumStr, LogType.LogData)
            Dim s As Sentence
            s.echo = echo
            s.str = phrase
            m_spkaccodati.Enqueue(s)
            ret = VoceError.TTS_SentenceEnqued
            Return ret
        End If

        parsedphrase = ParsePhrase(phrase)
        m_isspeaking = True
        ret = SpeakUpRAW(parsedphrase)
        ' Stores the raw phrase rather than the parsed one, so Repeat applies the current volume
        ' and rate again.
        If ret = VoceError.AllOK And echo = False Then m_lastspoken = phrase
        DumStr = "DLL - TTS SpeakUp " & ret.ToString
        addtolog(DumStr, LogType.LogData)
        Return ret
    End Function

    ''' <summary>
    ''' Passes the length in UTF-16 characters. It does no parsing and no queue check, so callers
    ''' handle m_isspeaking.
    ''' </summary>
    Public Function SpeakUpRAW(ByVal phrase As String) As VoceError
        Dim lenStr As Integer = phrase.Length
        Dim StrPtr As New StringPtr(phrase)
        Return SpeakTTSUnicode(m_hwnd, StrPtr, lenStr, licenceok, m_par.PRIORITY_DURINGTTS)
    End Function
    ''' <summary>
    ''' Errors from the native call are swallowed, and the function returns its default value.
    ''' </summary>
    Public Function destroy() As VoceError
        Try
            UninitializeTTS(m_hwnd)
        Catch ex As Exception
        End Try


    End Function
    ''' <summary>
    ''' Stops only the current speech; the queue and m_isspeaking are untouched, so SpeakUp keeps
    ''' enqueueing until SpeakEnded.
    ''' </summary>
    Public Function stopspeak() As VoceError
        Return StopSpeaking(m_hwnd)
    End Function
    ''' <summary>
    ''' The queue is cleared before the stop, so a stop notification has nothing left to dequeue.
    ''' </summary>
    Public Function StopAllSpeaking() As VoceError
        addtolog("StopAllSpeaking", LogType.LogData)
        m_spkaccodati.Clear()
        m_isspeaking = False
        Dim risStop As VoceError = StopSpeaking(m_hwnd)
        Debug.WriteLine(risStop)
        Return risStop
    End Function
    Private Function ParsePhrase(ByVal str As String) As String
        Dim phrase As String = ""
        ' With Volume 5 and Rate 3, the prefix is ESC "\vol=5\ " ESC "\rate=3\ " followed by the
        ' text. The rules run in list order over the whole string, tags included.
        phrase = Chr(27) + "\vol=" + m_par.Volume.ToString + "\ " + Chr(27) + "\rate=" + m_par.Rate.ToString + "\ " + str

        For Each _regexp As RegexTTS In m_par.myRegexTTS
            phrase = System.Text.RegularExpressions.Regex.Replace(phrase, _regexp.CheckRule, _regexp.ReplaceString)
        Next
        ' Every occurrence of ESCTTS, including ones produced by the rules, becomes character 27.
        phrase = phrase.Replace(m_par.ESCTTS, Chr(27))
        Return phrase
    End Function
    Private Sub m_TTS_TTSStarted(ByRef processed As Boolean) Handles Me.TTSStarted

    End Sub
End Class

Friend Class Memory
    Private Const LMEM_MOVEABLE As Integer = &H2
    Private Const LMEM_ZEROINIT As Integer = &H40
    Private Const LPTR As Integer = (LMEM_FIXED Or LMEM_ZEROINIT)
    Private Const LMEM_FIXED As Integer = &H0

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function LocalReAlloc(ByVal hMem As IntPtr, _
             ByVal uBytes As Integer, ByVal fuFlags As Integer) _
         As IntPtr
    End Function

    ''' <summary>
    ''' The block is fixed and zero-filled, so the string helpers get their terminator without
    ''' writing it.
    ''' </summary>
    Public Shared Function AllocHLocal(ByVal cb As Integer) As IntPtr
        Return LocalAlloc(LMEM_FIXED Or LMEM_ZEROINIT, cb)
    End Function

    ''' <summary>
    ''' A zero handle is ignored.
    ''' </summary>
    Public Shared Sub FreeHLocal(ByVal hlocal As IntPtr)
        If Not hlocal.Equals(IntPtr.Zero) Then
            If Not IntPtr.Zero.Equals(LocalFree(hlocal)) Then
            End If
            hlocal = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' LMEM_MOVEABLE lets the block move, so callers must use the returned pointer, and a zero
    ''' result throws.
    ''' </summary>
    Public Shared Function ReAllocHLocal(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        Dim retval As IntPtr = LocalReAlloc(pv, cb, LMEM_MOVEABLE)
        If retval.Equals(IntPtr.Zero) Then

            Throw New OutOfMemoryException()

        End If
        Return retval
    End Function
    ''' <summary>
    ''' For "abc", (1 + 3) * 2 = 8 bytes are allocated and 6 are copied; the last two stay zero from
    ''' ZEROINIT and end the string. Nothing returns a zero pointer.
    ''' </summary>
    Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
        If s Is Nothing Then
            Return IntPtr.Zero
        End If
        Dim hlocal As IntPtr
        Dim dwSize As Integer
        Dim strLen As Integer

        strLen = s.Length
        dwSize = (1 + strLen) * 2
        hlocal = Memory.AllocHLocal(dwSize)


        If hlocal.Equals(IntPtr.Zero) Then
            Throw New OutOfMemoryException()
        End If

        Marshal.Copy(s.ToCharArray, 0, hlocal, s.Length)
        Return hlocal
    End Function
    ''' <summary>
    ''' Each character's code goes into a 257-byte table as one byte. For "ab", 6 bytes are
    ''' allocated and 2 copied, and the zeroed remainder ends the string.
    ''' </summary>
    Public Shared Function StringToHLocalansi(ByVal s As String) As IntPtr
        Dim t(256) As Byte
        Dim i As Integer
        For i = 1 To Len(s)
            t(i - 1) = AscW(Mid(s, i, 1))
        Next

        If s Is Nothing Then
            Return IntPtr.Zero
        End If
        Dim hlocal As IntPtr
        Dim dwSize As Integer
        Dim strLen As Integer

        strLen = s.Length
        dwSize = (1 + strLen) * 2
        hlocal = Memory.AllocHLocal(dwSize)

        If hlocal.Equals(IntPtr.Zero) Then
            Throw New OutOfMemoryException()
        End If

        Marshal.Copy(t, 0, hlocal, s.Length)

        Return hlocal
    End Function
End Class
