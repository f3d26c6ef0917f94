' Provides shared helpers for a device program: launching programs, a single-instance check and
' FTP transfers through the native vo-ce.dll, finding a storage folder, copying files from
' Engine.FlashPath into Engine.VocePath, and levelled logging. Strings reach the native library as
' StringPtrAnsi values built by StrToPtr. Both addtolog overloads map a LogType to a numeric code
' and a minimum level. They write to the file log through Log.instance when LogToFile reaches that
' level. They send over the socket when LogToTcp reaches it and StartLogToSocket has run.
' StartLogToSocket creates m_voceLogListener once, and StopLogToSocket disposes and clears it.
Imports System.Threading.Thread
Imports System.IO
Imports System.Text
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Public Class VoceUtility
    Private Const MAX_PATH As Long = 260
    Private Const INVALID_HANDLE_VALUE As Long = -1
    ''' <summary>
    ''' mGetIpsmNew ORs these two flags (&amp;H10 + &amp;H100 = &amp;H110) and keeps a folder only
    ''' when both bits are set.
    ''' </summary>
    Private Const FILE_ATTRIBUTE_DIRECTORY As Long = &H10
    Private Const FILE_ATTRIBUTE_TEMPORARY As Long = &H100
    Private Const SHGFI_TYPENAME As Long = &H400

    Private Structure FILETIME
        Dim dwLowDateTime As Long
        Dim dwHighDateTime As Long
    End Structure

    Private Structure FILE_PARAMS
        Dim fAttributes As Long
        Dim sFileRoot As String
        Dim sFileNameExt As String
    End Structure

    Private Structure SHFILEINFO
        Dim hIcon As Long        '/* out: icon */
        Dim iIcon As Long      '/* out: icon index */
        Dim dwAttributes As Long  '/* out: SFGAO_ flags */
        Dim szDisplayName As String
        '/* out: display name (or path) */
        Dim szTypeName As String '/* out: type name */
    End Structure

    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Long
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Long
        Dim nFileSizeLow As Long
        Dim dwReserved0 As Long
        Dim dwReserved1 As Long
        Dim cFileName As String
        Dim cAlternate As String
    End Structure

    Private Structure SYSTEMTIME
        Dim wYear As Integer
        Dim wMonth As Integer
        Dim wDayOfWeek As Integer
        Dim wDay As Integer
        Dim wHour As Integer
        Dim wMinute As Integer
        Dim wSecond As Integer
        Dim wMilliseconds As Integer
    End Structure

    Private Declare Function FindFirstFile Lib "coredll.dll" Alias "FindFirstFile" (ByVal lpFileName As String, ByVal lpFindFileData As WIN32_FIND_DATA) As Long
    Private Declare Function FindClose Lib "coredll.dll" Alias "FindClose" (ByVal hFindFile As Long) As Long
    ''' <summary>
    ''' Both FTP entry points take five ANSI string pointers; GetFtpFile counts only 1 as success,
    ''' and PutFtpFile treats any nonzero value as success.
    ''' </summary>
    Private Declare Function getFTPFileBase Lib "vo-ce.dll" Alias "getFTPFileBase" (ByVal LocalFile As StringPtrAnsi, ByVal RemoteFile As StringPtrAnsi, ByVal FtpServer As StringPtrAnsi, ByVal FtpUser As StringPtrAnsi, ByVal ftppwd As StringPtrAnsi) As Integer
    Private Declare Function putFTPFileBase Lib "vo-ce.dll" Alias "putFTPFileBase" (ByVal LocalFile As StringPtrAnsi, ByVal RemoteFile As StringPtrAnsi, ByVal FtpServer As StringPtrAnsi, ByVal FtpUser As StringPtrAnsi, ByVal ftppwd As StringPtrAnsi) As Integer
    ''' <summary>
    ''' UniqueInstance calls this with a zero pointer and reads a result of 0 as the single-instance
    ''' case.
    ''' </summary>
    Private Declare Function SetMutex Lib "vo-ce.dll" Alias "SetMutex" (ByVal hMem As IntPtr) As Integer
    Private Declare Function StartProgram Lib "vo-ce.dll" Alias "StartProgram" (ByVal Program As StringPtrAnsi, ByVal Parameter As StringPtrAnsi) As Integer
    ''' <summary>
    ''' Created lazily by StartLogToSocket and passed to Log.instance.SendToSocket on each socket
    ''' log.
    ''' </summary>
    Private Shared m_voceLogListener As ListnerVoceLog
    ''' <summary>
    ''' Log verbosity thresholds: 0 disables output, and higher values let more LogTypes through
    ''' (ErrorData at 1 up to Performancedata at 6).
    ''' </summary>
    Public Shared LogToFile As Integer = 0
    Public Shared LogToTcp As Integer = 0
    ''' <summary>
    ''' Socket logging happens only while this is True, whatever LogToTcp says.
    ''' </summary>
    Private Shared m_logtosocket As Boolean = False
    ''' <summary>
    ''' Cache for GetIpsmNew; an empty string means the path has not been computed yet.
    ''' </summary>
    Private Shared mGetIpsm As String = ""
    ''' <summary>
    ''' The flag is set before the try, so it stays True even if the listener cannot be created or
    ''' started; any exception is swallowed.
    ''' </summary>
    Public Shared Sub StartLogToSocket(ByVal hwnd As Long, ByVal localport As Long, ByVal timeout As Long)
        m_logtosocket = True
        Try
            ' The listener is reused across calls, so a second start calls StartServer again on
            ' the existing instance.
            If (m_voceLogListener Is Nothing) Then
                m_voceLogListener = New ListnerVoceLog(hwnd, localport, Nothing, timeout)
            End If
            m_voceLogListener.StartServer()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' After the listener is disposed it is set to Nothing, so the next StartLogToSocket builds a
    ''' new one; a stop without a start throws inside the try and is ignored.
    ''' </summary>
    Public Shared Sub StopLogToSocket()
        m_logtosocket = False
        Try
            m_voceLogListener.StopServer()
            m_voceLogListener.Dispose()
            m_voceLogListener = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when SetMutex reports 0; any other value means False.
    ''' </summary>
    Public Shared Function UniqueInstance() As Boolean
        Dim result As Integer
        result = SetMutex(0)
        If result = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Sub ShellExecute(ByVal program As String, ByVal parameter As String)
        Dim myprogram As StringPtrAnsi = StrToPtr(program)
        Dim myparameter As StringPtrAnsi = StrToPtr(parameter)
        ' The return value of StartProgram is discarded, so callers get no success indication.
        StartProgram(myprogram, myparameter)
    End Sub

    ''' <summary>
    ''' Succeeds only if the native call returns 1 and the local file then exists; e.g. a return of
    ''' 1 with no file on disk gives False.
    ''' </summary>
    Public Shared Function GetFtpFile(ByRef Localfile As String, ByRef remotefile As String, ByVal ftpserver As String, ByVal ftpuser As String, ByVal ftppassword As String) As Boolean
        Dim result As Integer
        result = getFTPFileBase(StrToPtr(Localfile), StrToPtr(remotefile), StrToPtr(ftpserver), StrToPtr(ftpuser), StrToPtr(ftppassword))
        If (result = 1) Then
            If Not (File.Exists(Localfile)) Then
                result = 0
            End If
        End If
        Return result = 1
    End Function
    ''' <summary>
    ''' The local file must exist before any transfer is tried; a missing file returns False without
    ''' calling the native library.
    ''' </summary>
    Public Shared Function PutFtpFile(ByRef Localfile As String, ByRef remotefile As String, ByVal ftpserver As String, ByVal ftpuser As String, ByVal ftppassword As String) As Boolean
        Dim result As Integer
        If (File.Exists(Localfile)) Then
            result = putFTPFileBase(StrToPtr(Localfile), StrToPtr(remotefile), StrToPtr(ftpserver), StrToPtr(ftpuser), StrToPtr(ftppassword))
            If (result = 0) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each call allocates a new native copy of the string through StringPtrAnsi.
    ''' </summary>
    Public Shared Function StrToPtr(ByVal myStr As String) As StringPtrAnsi
        Return New StringPtrAnsi(myStr)
    End Function
    ''' <summary>
    ''' mGetIpsmNew never returns an empty string (at least "\vo-ce"), so the scan runs only on the
    ''' first call.
    ''' </summary>
    Public Shared Function GetIpsmNew() As String
        If mGetIpsm = "" Then
            mGetIpsm = mGetIpsmNew()
        End If
        Return mGetIpsm
    End Function
    ''' <summary>
    ''' Scans the root folders and keeps the last one marked both directory and temporary. With none
    ''' found, or with "\Network" as the last match, the prefix is dropped and "\vo-ce" is returned;
    ''' e.g. a match "\Storage Card" gives "\Storage Card\vo-ce".
    ''' </summary>
    Private Shared Function mGetIpsmNew() As String
        Dim di As New IO.DirectoryInfo("\")
        Dim diLoop As IO.DirectoryInfo
        Dim path As String = "\"
        For Each diLoop In di.GetDirectories()
            If (diLoop.Attributes And (FILE_ATTRIBUTE_DIRECTORY + FILE_ATTRIBUTE_TEMPORARY)) = FILE_ATTRIBUTE_DIRECTORY + FILE_ATTRIBUTE_TEMPORARY Then
                path = diLoop.FullName
            End If
        Next
        If path = "\" Then path = ""
        If path = "\Network" Then path = ""
        Return path + "\vo-ce"
    End Function
    Private Shared Function ChangeCopyPath(ByVal fileName As String) As String
        Dim strArray() As String = fileName.Split("\"c, IO.Path.DirectorySeparatorChar)
        Return Engine.VocePath + "\" + strArray(strArray.GetUpperBound(0)).Replace("file:///", "")
    End Function
    ''' <summary>
    ''' Copies each file in Engine.FlashPath into Engine.VocePath, overwriting existing copies;
    ''' nothing happens if the flash folder is missing.
    ''' </summary>
    Public Shared Sub CopyAllFromIPSM(ByVal allfiles As Boolean)
        Dim fi As IO.FileInfo = Nothing
        If (Directory.Exists(Engine.FlashPath)) Then
            For Each filename As String In Directory.GetFiles(Engine.FlashPath)
                If Not (allfiles) Then
                    ' With allfiles False, files whose last three characters are GRM, SPA or WAV
                    ' (any case) are skipped; the test looks only at those characters, not at a
                    ' real extension.
                    If (UCase(Right(filename, 3)) <> "GRM") And (UCase(Right(filename, 3)) <> "SPA") And (UCase(Right(filename, 3)) <> "WAV") Then
                        File.Copy(filename, ChangeCopyPath(filename), True)
                    End If
                Else
                    File.Copy(filename, ChangeCopyPath(filename), True)
                End If
            Next
        End If
    End Sub
    Public Shared Function StrToPtrU(ByVal myStr As String) As StringPtr
        Return New StringPtr(myStr)
    End Function

    ''' <summary>
    ''' UTF-8 encoding; both addtolog overloads and the log writers depend on this byte form.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        Return Encoding.UTF8.GetBytes(str)
    End Function
    ''' <summary>
    ''' Produces the same UTF-8 bytes as StrToByteArray.
    ''' </summary>
    Public Shared Function StrToByteArrayUnicode(ByVal Str As String) As Byte()
        Return Encoding.UTF8.GetBytes(Str)
    End Function
    ''' <summary>
    ''' Each LogType selects a code and a level: server-to-client 49 and client-to-server 50 at
    ''' level 3, ASR 80, TTS 81 and Regex 82 at level 4, LogData 90 at level 5, ErrorData 91 at
    ''' level 1, ASRdata 51 at level 2, Performancedata 1 at level 6. For example, with LogToFile =
    ''' 4 and LogToTcp = 2, ErrorData goes to both outputs, while LogData goes to neither.
    ''' </summary>
    Public Shared Sub addtolog(ByVal stringa As String, Optional ByVal tipo As LogType = LogType.LogData)
        Dim buf() As Byte
        Dim lenbuf As Integer
        Dim flog As Boolean
        Dim tcplog As Boolean
        Dim cod As Integer
        tcplog = False
        flog = False
        If tipo = LogType.SocketDataServerToClient Then
            cod = 49
            If (LogToFile >= 3) Then
                flog = True
            End If
            If (LogToTcp >= 3) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.SocketDataClientToServer Then
            ' Only client-to-server entries force a garbage collection before logging.
            GC.Collect()
            cod = 50
            If (LogToFile >= 3) Then
                flog = True
            End If
            If (LogToTcp >= 3) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataASR Then
            cod = 80
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataTTS Then
            cod = 81
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataRegex Then
            cod = 82
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.LogData Then
            cod = 90
            If (LogToFile >= 5) Then
                flog = True
            End If
            If (LogToTcp >= 5) Then
                tcplog = True
            End If
        End If

        If tipo = LogType.ErrorData Then
            cod = 91
            If (LogToFile >= 1) Then
                flog = True
            End If
            If (LogToTcp >= 1) Then
                tcplog = True
            End If
        End If

        If tipo = LogType.ASRdata Then
            cod = 51
            If (LogToFile >= 2) Then
                flog = True
            End If
            If (LogToTcp >= 2) Then
                tcplog = True
            End If
        End If

        If tipo = LogType.Performancedata Then
            cod = 1
            If (LogToFile >= 6) Then
                flog = True
            End If
            If (LogToTcp >= 6) Then
                tcplog = True
            End If
        End If

        ' Encoding happens even when no output is enabled.
        buf = VoceUtility.StrToByteArray(stringa)
        ' Upper bound plus one is the byte count; an empty string gives upper bound -1 and length
        ' 0.
        lenbuf = buf.GetUpperBound(0) + 1
        If (flog) Then
            Log.instance.WriteToLog(cod, buf, lenbuf)
        End If
        ' Socket output needs both the level test and an active StartLogToSocket.
        If tcplog And m_logtosocket Then
            Log.instance.SendToSocket(m_voceLogListener, cod, buf, lenbuf)
        End If


    End Sub
    ''' <summary>
    ''' Same mapping as the string overload, with two differences: LogData needs level 4 here
    ''' instead of 5, and Performancedata has no branch, so it keeps code 0 and is never written.
    ''' The caller supplies lenbuf, which is passed through unchanged.
    ''' </summary>
    Public Shared Sub addtolog(ByVal buf() As Byte, ByVal lenbuf As Integer, Optional ByVal tipo As LogType = LogType.LogData)
        Dim flog As Boolean
        Dim tcplog As Boolean
        Dim cod As Integer
        flog = False
        tcplog = False
        If tipo = LogType.SocketDataServerToClient Then
            cod = 49
            If (LogToFile >= 3) Then
                flog = True
            End If
            If (LogToTcp >= 3) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.SocketDataClientToServer Then
            cod = 50
            If (LogToFile >= 3) Then
                flog = True
            End If
            If (LogToTcp >= 3) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataASR Then
            cod = 80
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataTTS Then
            cod = 81
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.MasterLogDataRegex Then
            cod = 82
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.LogData Then
            cod = 90
            If (LogToFile >= 4) Then
                flog = True
            End If
            If (LogToTcp >= 4) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.ErrorData Then
            cod = 91
            If (LogToFile >= 1) Then
                flog = True
            End If
            If (LogToTcp >= 1) Then
                tcplog = True
            End If
        End If
        If tipo = LogType.ASRdata Then
            cod = 51
            If (LogToFile >= 2) Then
                flog = True
            End If
            If (LogToTcp >= 2) Then
                tcplog = True
            End If
        End If
        ' Any LogType without a branch leaves both flags False, so nothing is written or sent.
        If flog Then
            Log.instance.WriteToLog(cod, buf, lenbuf)
        End If
        If tcplog And m_logtosocket Then
            Log.instance.SendToSocket(m_voceLogListener, cod, buf, lenbuf)
        End If
    End Sub

   
End Class
