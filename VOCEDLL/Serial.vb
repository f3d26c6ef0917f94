' Licence checks and machine IDs are obtained from vo-ce.dll, a network adapter's hardware address
' is read through GetAdaptersInfo, and binary log records are buffered and appended to a
' size-capped file. Licence forwards to SerialNumber, which maps native return codes to
' Parameter.TypeLicence values. Log is a lazily created singleton: WriteToLog copies each record
' into a shared synchronized list and starts StartThread, which drains that list to
' Engine.LogFileName under a mutex and then clears the started flag. SendToSocket and StartThread
' emit the same record layout: a type byte, a returndate timestamp, an 8-character length field,
' then the payload.
Option Explicit On

Imports System.Runtime.InteropServices


Public Class Licence
    Dim m_sn As New SerialNumber
    Public Function CheckLicence(ByVal licence As String) As Boolean
        ' Full, Temp and Light all count as valid, so this is True for any code chkSerialNumber
        ' maps to a non-None licence type.
        Return (m_sn.chkSerialNumber(licence) <> Parameter.TypeLicence.None)
    End Function
    Public Function getMachineId(ByVal mhwnd As IntPtr) As String
        Return m_sn.CreateMachineID(mhwnd)
    End Function
    Public Function getMachineId() As String
        ' Uses the engine singleton's window handle instead of a caller-supplied one.
        Return m_sn.CreateMachineID(Engine.Instance.HWND)
    End Function
End Class

Friend Class SerialNumber
    Private Declare Function CheckSerialNumber Lib "vo-ce.dll" (ByVal Licence As StringPtrAnsi) As VoceError
    Private Declare Function GetMachineId Lib "vo-ce.dll" (ByVal hwnd As IntPtr, ByVal machineId As StringPtrAnsi) As VoceError
    ''' <summary>
    ''' Any native code other than the three accepted ones, including unknown errors, becomes
    ''' TypeLicence.None; the raw code is logged either way.
    ''' </summary>
    Public Function chkSerialNumber(ByVal licence As String) As Parameter.TypeLicence
        Dim retErr As VoceError
        Dim ris As Parameter.TypeLicence


        retErr = CheckSerialNumber(VoceUtility.StrToPtr(licence))
        Select Case retErr
            Case VoceError.AllOK
                ris = Parameter.TypeLicence.Full
            Case VoceError.VOCE_LICENSEOK_TEMP
                ris = Parameter.TypeLicence.Temp
            Case VoceError.VOCE_LICENSEOK_LIGHT
                ris = Parameter.TypeLicence.Light
            Case Else
                ris = Parameter.TypeLicence.None
        End Select
        VoceUtility.addtolog("ChkSerialNumber =" & retErr.ToString, LogType.LogData)
        Return ris
    End Function
    ''' <summary>
    ''' Returns True only for the temporary-licence code, so a full or light licence yields False
    ''' here.
    ''' </summary>
    Public Function chkSerialNumberDemo(ByVal licence As String) As Boolean
        Dim retErr As VoceError

        retErr = CheckSerialNumber(VoceUtility.StrToPtr(licence))

        If retErr = VoceError.VOCE_LICENSEOK_TEMP Then Return True

        Return False

    End Function

    Public Function CreateMachineID(ByVal mhwnd As IntPtr) As String
        Return CreateMachineID(0, mhwnd)
    End Function
    ''' <summary>
    ''' The ID is read back from psbuf after GetMachineId fills it; seme plays no part in the
    ''' result.
    ''' </summary>
    Public Function CreateMachineID(ByVal seme As Integer, ByVal mhwnd As IntPtr) As String

        Dim vs As String = "                    "
        Dim psbuf As StringPtrAnsi = VoceUtility.StrToPtr(vs)
        GetMachineId(mhwnd, psbuf)
        Return psbuf.ToString()
    End Function

End Class

Friend Class MacAddress

    ''' <summary>
    ''' Called twice, first with a null pointer and zero length so the required size comes back in
    ''' pOutBufLen, then with the allocated buffer.
    ''' </summary>
    Private Declare Function GetAdaptersInfo Lib "Iphlpapi" (ByVal pAdapterInfo As IntPtr, ByRef pOutBufLen As Int32) As Int32
    Private Declare Function LocalAlloc Lib "coredll" (ByVal uFlags As Int32, ByVal uBytes As Int32) As IntPtr
    Private Declare Function LocalFree Lib "coredll" (ByVal hMem As IntPtr) As IntPtr

    Private Const ERROR_BUFFER_OVERFLOW As Int32 = 111
    Private Const LMEM_FIXED As Int32 = &H0
    Private Const LMEM_ZEROINIT As Int32 = &H40


    Private mMacADDR As String
    ReadOnly Property MacAddress() As Object
        Get
            Return mMacADDR
        End Get
    End Property

    Public Sub New()
        Dim rb() As Byte = GetMacAddress()
        ' BitConverter.ToString renders the bytes as hyphen-separated hex pairs, e.g. {&H00, &H1A}
        ' gives "00-1A"; the all-zero fallback arrays give seven "00" pairs.
        mMacADDR = BitConverter.ToString(rb)
    End Sub

    ''' <summary>
    ''' Only the first adapter's entry at the start of the buffer is read, and the fallback is a
    ''' 7-byte zero array. If the size query does not return ERROR_BUFFER_OVERFLOW, p stays
    ''' IntPtr.Zero and the reads use offsets from zero.
    ''' </summary>
    Function GetMacAddress() As Byte()
        Dim p As IntPtr = IntPtr.Zero
        Try
            Dim outBufLen As Int32 = 0
            'Determine the memory we need to preallocate
            If GetAdaptersInfo(p, outBufLen) = ERROR_BUFFER_OVERFLOW Then
                'Save memory on the heap
                p = LocalAlloc(LMEM_ZEROINIT, outBufLen)
                'Get the adapter info from the operating system
                GetAdaptersInfo(p, outBufLen)

            End If
            'move the pointer for the memory location
            Dim tp As New IntPtr(p.ToInt32 + 400)
            'Allocate a buffer for the first byte (the length of the MAC address)
            Dim l(0) As Int32

            'Copy the length from memory to the array
            Runtime.InteropServices.Marshal.Copy(tp, l, 0, 1)
            'Make sure that the length of the MAC address is less than 8 bytes
            If l(0) >= 1 And l(0) <= 7 Then
                ' VB array bounds are inclusive, so an upper bound of l(0) - 1 gives exactly l(0)
                ' bytes.
                Dim t1(l(0) - 1) As Byte
                'Move the pointer for the memory location, then read the MAC address
                tp = New IntPtr(p.ToInt32 + 404)
                Runtime.InteropServices.Marshal.Copy(tp, t1, 0, l(0))
                'Return the MAC address

                Return t1
            Else
                ' Dim r2(6) declares seven elements, not six.
                Dim r2(6) As Byte
                Return r2
            End If
        Catch
            'When it failed to find an adapter, return a fake MAC address
            Dim r1(6) As Byte
            Return r1
        Finally
            'Memory deallocation is as important as allocation!
            If p.Equals(IntPtr.Zero) = False Then
                ' LocalFree returns a null handle on success; any other result throws here from
                ' the Finally block, which replaces whatever the Try or Catch was returning.
                If Not IntPtr.Zero.Equals(LocalFree(p)) Then
                    Throw New System.ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error)
                Else
                    p = IntPtr.Zero
                End If
            End If
        End Try
    End Function
End Class

Public Class Log

    ''' <summary>
    ''' Double-checked locking: the outer test skips the lock once the instance exists, and the
    ''' inner test stops two threads that both passed the outer test from each constructing a Log.
    ''' </summary>
    Public Shared ReadOnly Property instance() As Log
        Get
            If _Instance Is Nothing Then
                SyncLock syncroot
                    If _Instance Is Nothing Then
                        _Instance = New Log
                    End If
                End SyncLock
            End If
            Return _Instance
        End Get
    End Property


    ''' <summary>
    ''' mlogs wraps the shared list so Add and Remove from callers and the writer thread are
    ''' serialized. The loop spins until the wall-clock second changes, then stores the millisecond
    ''' tick remainder at that boundary in m_offset, so construction can block for up to about a
    ''' second.
    ''' </summary>
    Private Sub New()
        mlogs = System.Collections.ArrayList.Synchronized(list)
        Dim previouse As Integer = Date.Now.Second
        Dim go As Boolean = True
        Dim att As Integer
        While (go)
            att = Date.Now.Second
            If previouse <> att Then
                m_offset = Environment.TickCount Mod 1000
                go = False
            End If
        End While
    End Sub

    Private Shared _Instance As Log
    Shared syncroot As New Object
    Shared syncroot2 As New Object
    Shared list As New ArrayList
    Private Shared mut As New System.Threading.Mutex

    Shared mlogs As ArrayList

    Private Class LogData
        Public Len As Integer
        Public buf() As Byte
        Public type As Integer
        Public logged As Boolean = False
        Public Timestap As Date
        Public counter As Integer
    End Class

    Private Class logs
        Inherits ArrayList
    End Class

    Dim m_offset As Integer = 0
    Dim mval As Integer
    Dim mlenbuf As Integer
    Dim mbuf As IntPtr

    ''' <summary>
    ''' Builds the 19-character timestamp used in every record: "MM-dd HH:mm:ss " (15 characters)
    ''' plus the tick count modulo 10000 cut to four characters, e.g. TickCount 1234567 gives
    ''' "4567".
    ''' </summary>
    Public Function returndate() As String
        Dim tck As Integer = Environment.TickCount
        tck = tck Mod 10000
        st = Right("0000" & Format(tck, ""), 4)
        Return Format(Now, "MM-dd HH:mm:ss ") & st
    End Function
    Dim st As String = ""

    ''' <summary>
    ''' valo must fit in a Byte; that conversion happens before the Try. Send failures are swallowed
    ''' so logging never throws to the caller.
    ''' </summary>
    Public Sub SendToSocket(ByVal m_voceLogListener As ListnerVoceLog, ByVal valo As Integer, ByVal buf() As Byte, ByVal lenbuf As Long)

        Dim val As Byte = CType(valo, Byte)
        Dim st As String
        Try
            If m_voceLogListener.IsClientConnected Then
                m_voceLogListener.sendToLog(val)
                st = returndate()
                m_voceLogListener.sendToLog(st)
                ' Pads with spaces and truncates to exactly 8 characters, e.g. a length of 123
                ' becomes "123     ".
                st = Left(lenbuf.ToString() & Space(8), 8)
                m_voceLogListener.sendToLog(st)
                m_voceLogListener.sendToLog(buf, lenbuf)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' WaitOne(0) only tries the mutex without waiting; if another writer holds it, Exit Try still
    ''' runs Finally, which clears ThreadStarted and leaves the queued records for the next thread.
    ''' </summary>
    Private Sub StartThread()
        Dim val As Byte
        Dim fs As System.IO.FileStream = Nothing
        Dim timestap As String = ""
        Dim st As String = ""
        Dim ld As LogData = Nothing
        Dim bw As System.IO.BinaryWriter = Nothing
        Dim preso As Boolean = False
        Try
            preso = mut.WaitOne(0, False)
            If Not preso Then
                Exit Try
            End If
            Dim newfile As Boolean = False
            Dim fi As New System.IO.FileInfo(Engine.LogFileName)

            If fi.Exists Then
                ' Past about 2,000,000 bytes the file is copied over any existing ".old" file and
                ' deleted, so at most one previous log is kept.
                If fi.Length > 2000000 Then
                    fi.CopyTo(Engine.LogFileName & ".old", True)
                    fi.Delete()
                    newfile = True
                End If
            Else
                newfile = True
            End If
            fs = New System.IO.FileStream(Engine.LogFileName, IO.FileMode.Append)
            bw = New System.IO.BinaryWriter(fs)

            ' A fresh file starts with a type-2 header record whose payload is the executing
            ' assembly's version string.
            If newfile Then
                Try
                    val = 2
                    bw.Write(val)
                    st = returndate()
                    bb = VoceUtility.StrToByteArray(st)
                    bw.Write(bb, 0, st.Length)
                    timestap = "Version: " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
                    st = Left(timestap.Length.ToString() & Space(8), 8)
                    bb = VoceUtility.StrToByteArray(st)
                    bw.Write(bb, 0, st.Length)
                    bb = VoceUtility.StrToByteArray(timestap)
                    bw.Write(bb, 0, timestap.Length)
                Catch ex As Exception
                End Try
            End If

            ' The loop bound is fixed when the loop starts and every pass takes element 0, so
            ' records queued during the drain wait for a later thread. The written timestamp comes
            ' from returndate at write time, not from LogData.Timestap.
            For i As Integer = 1 To mlogs.Count
                Try
                    ld = mlogs(0)

                    val = CType(ld.type, Byte)
                    bw.Write(val)

                    timestap = returndate()
                    bb = VoceUtility.StrToByteArray(timestap)
                    bw.Write(bb, 0, timestap.Length)

                    timestap = Left(ld.Len.ToString() & Space(8), 8)
                    bb = VoceUtility.StrToByteArray(timestap)
                    bw.Write(bb, 0, timestap.Length)
                    bw.Write(ld.buf, 0, ld.Len)
                Catch ex As Exception
                Finally
                    If ld IsNot Nothing Then
                        ' Removing in Finally means a record that fails to write is dropped rather
                        ' than retried.
                        mlogs.Remove(ld)
                        ld.buf = New Byte(0) {}
                    End If
                End Try
                ' Each record adds a 50 ms pause, so draining n records takes at least n × 50 ms.
                Threading.Thread.Sleep(50)
            Next
        Catch ex2 As Exception
            ' Any failure outside the per-record Try, such as opening the file, discards every
            ' queued record.
            mlogs.Clear()
        Finally
            If bw IsNot Nothing Then
                bw.Close()
            End If

            If fs IsNot Nothing Then
                fs.Close()
            End If
            ' Clearing the flag before releasing the mutex lets the next WriteToLog start a new
            ' writer thread.
            ThreadStarted = False
            If preso Then mut.ReleaseMutex()
        End Try
    End Sub

    Dim ThreadStarted As Boolean = False

    Dim bb() As Byte
    Private t As Threading.Thread

    ''' <summary>
    ''' The caller's buffer is copied, so it can be reused right after the call. lenbuf must not
    ''' exceed buf's length, or Array.Copy throws before anything is queued.
    ''' </summary>
    Public Sub WriteToLog(ByVal val As Integer, ByVal buf() As Byte, ByVal lenbuf As Long)
        Dim dt As New LogData
        dt.Len = CType(lenbuf, Integer)
        dt.type = val
        dt.Timestap = Now
        ' New Byte(lenbuf) allocates lenbuf + 1 bytes, but only Len bytes are written to the file.
        dt.buf = New Byte(lenbuf) {}
        Array.Copy(buf, 0, dt.buf, 0, CType(lenbuf, Integer))
        Try
            mlogs.Add(dt)
        Catch ex As Exception

        End Try
        ' A writer thread is started only when none is marked as running. Records added while one
        ' runs are picked up by it or, once it finishes, by the next call.
        If ThreadStarted = False Then
            ThreadStarted = True
            t = New Threading.Thread(AddressOf StartThread)
            t.Start()
        End If
    End Sub

End Class
