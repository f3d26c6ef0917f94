Imports System.Runtime.InteropServices

''' <summary>
''' A running process, from the device's tool-help snapshot. LastTime keeps the thread-time total
''' of the previous sample.
''' </summary>
Friend Class ProcessEntry
    ''' <summary>
    ''' The process flag limits the snapshot to processes; ThreadEntry passes its own flag to the
    ''' same snapshot call declared below.
    ''' </summary>
    Private Const TH32CS_SNAPPROCESS As Integer = 2

    ''' <summary>
    ''' Sequential Unicode layout matches the native entry, so szExeFile is marshalled inline as a
    ''' fixed buffer of 260 UTF-16 characters rather than as a pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure PROCESSENTRY32
        Public dwSize As UInt32
        Public cntUsage As UInt32
        Public th32ProcessID As UInt32
        Public th32DefaultHeapID As UInt32
        Public th32ModuleID As UInt32
        Public cntThreads As UInt32
        Public th32ParentProcessID As UInt32
        Public pcPriClassBase As Int32
        Public dwFlags As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szExeFile As String
        Public th32MemoryBase As UInt32
        Public th32AccessKey As UInt32
    End Structure

    ''' <summary>
    ''' These two are Friend so that ThreadEntry can open and close its thread snapshot through
    ''' them.
    ''' </summary>
    Friend Declare Function CreateToolhelp32Snapshot Lib "toolhelp.dll" (ByVal dwFlags As Integer, ByVal th32ProcessID As UInt32) As IntPtr
    Friend Declare Function CloseToolhelp32Snapshot Lib "toolhelp.dll" (ByVal hSnapshot As IntPtr) As Boolean
    Private Declare Function Process32First Lib "toolhelp.dll" (ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean
    Private Declare Function Process32Next Lib "toolhelp.dll" (ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean

    Private m_processid As UInt32
    Private m_exefile As String
    ''' <summary>
    ''' Starts at 0 and changes only through the LastTime setter; GetProcess never sets it.
    ''' </summary>
    Private m_lasttime As Long = 0

    Public ReadOnly Property ProcessID() As UInt32
        Get
            Return m_processid
        End Get
    End Property

    Public ReadOnly Property ExeFile() As String
        Get
            Return m_exefile
        End Get
    End Property

    Public Property LastTime() As Long
        Get
            Return m_lasttime
        End Get
        Set(ByVal Value As Long)
            m_lasttime = Value
        End Set
    End Property

    Public Shared Function GetProcess() As ArrayList
        Dim lista As New ArrayList
        Dim pe As New PROCESSENTRY32
        ' The tool-help calls read dwSize to know the structure's size, so it must be set before
        ' Process32First.
        pe.dwSize = CUInt(Marshal.SizeOf(pe))
        ' Process ID 0 asks for a snapshot of all processes.
        Dim snap As IntPtr = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
        ' The one pe is reused: each call overwrites it with the next process and returns False
        ' after the last, which ends the loop; a snapshot with no processes yields an empty list.
        Dim trovato As Boolean = Process32First(snap, pe)
        While trovato
            Dim elem As New ProcessEntry
            elem.m_processid = pe.th32ProcessID
            ' The name and ID are taken into a new object now, since the next Process32Next
            ' overwrites pe.
            elem.m_exefile = pe.szExeFile
            lista.Add(elem)
            trovato = Process32Next(snap, pe)
        End While
        ' The handle is closed once the walk ends; the list holds only managed values, so it stays
        ' valid afterwards.
        CloseToolhelp32Snapshot(snap)
        Return lista
    End Function
End Class

''' <summary>
''' A thread of one process, from the device's tool-help snapshot.
''' </summary>
Friend Class ThreadEntry
    Private Const TH32CS_SNAPTHREAD As Integer = 4

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure THREADENTRY32
        Public dwSize As UInt32
        Public cntUsage As UInt32
        Public th32ThreadID As UInt32
        Public th32OwnerProcessID As UInt32
        Public tpBasePri As Int32
        Public tpDeltaPri As Int32
        Public dwFlags As UInt32
        Public th32AccessKey As UInt32
        Public th32CurrentProcessID As UInt32
    End Structure

    Private Declare Function Thread32First Lib "toolhelp.dll" (ByVal hSnapshot As IntPtr, ByRef lpte As THREADENTRY32) As Boolean
    Private Declare Function Thread32Next Lib "toolhelp.dll" (ByVal hSnapshot As IntPtr, ByRef lpte As THREADENTRY32) As Boolean

    Private m_threadid As UInt32

    Public ReadOnly Property ThreadID() As UInt32
        Get
            Return m_threadid
        End Get
    End Property

    ''' <summary>
    ''' The snapshot may hold the threads of every process; only those owned by pid are kept.
    ''' </summary>
    Public Shared Function GetThreads(ByVal pid As UInt32) As ArrayList
        Dim lista As New ArrayList
        Dim te As New THREADENTRY32
        ' As in GetProcess, dwSize must be set before Thread32First.
        te.dwSize = CUInt(Marshal.SizeOf(te))
        Dim snap As IntPtr = ProcessEntry.CreateToolhelp32Snapshot(TH32CS_SNAPTHREAD, pid)
        Dim trovato As Boolean = Thread32First(snap, te)
        While trovato
            ' With pid 5 and a snapshot holding threads of processes 5 and 9, only the threads of
            ' 5 are added.
            If te.th32OwnerProcessID = pid Then
                Dim elem As New ThreadEntry
                elem.m_threadid = te.th32ThreadID
                lista.Add(elem)
            End If
            trovato = Thread32Next(snap, te)
        End While
        ' The thread snapshot is closed through ProcessEntry's declaration, the same way
        ' GetProcess closes its own.
        ProcessEntry.CloseToolhelp32Snapshot(snap)
        Return lista
    End Function
End Class
