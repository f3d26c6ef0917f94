' Samples free memory and per-process CPU time through coredll.dll and reports them to a window as
' messages. StartLog stores the target handle, the interval and the detail level in shared fields,
' copies the interval into PerformanceLog.mytimer, and starts a thread running TH. Each pass calls
' AvailableMemory and getTiming and sends the results through MyMessageWindow. getTiming keeps
' processList between calls, so each CPU figure is measured against the previous call and the
' first call reports 0.
Option Strict Off
Option Explicit On
Imports System
Imports System.Threading
imports Microsoft.WindowsCE.Forms

''' <summary>
''' Polls memory and CPU on a background thread and posts each sample to the window given to
''' StartLog. All state is shared, so a thread that a later StartLog has replaced ends at its next
''' pass.
''' </summary>
Friend Class LogPerf
	Private Shared ThreadTime As Long
	''' <summary>
	''' Kept as a Long and converted to IntPtr on every send.
	''' </summary>
	Private Shared mHwnd As Long
	Private Shared LogDetail As Integer = 6
	Private Shared Phis As Long
	Private Shared virtu As Long
	Private Shared Corrente As Thread
	Public Shared Sub StartLog(ByVal time As Long, ByVal hwnd As Long, ByVal log As Integer)
		
		mHwnd = hwnd
		ThreadTime = time
		' getTiming divides each process's CPU delta by mytimer, so the sleep interval doubles as
		' the measurement window.
		PerformanceLog.mytimer = time
		LogDetail = log
           Dim newth As Thread
           newth = New Thread(AddressOf TH)
		Corrente = newth
		newth.Start()
		
	End Sub
	
	Public Shared Sub StopLog()
		
		' The thread sees this only at its next loop test, after its current Sleep ends.
		ThreadTime = 0
	End Sub
	''' <summary>
	''' Written only when LogDetail is not 6. It holds the verbose per-process text from getTiming.
	''' </summary>
	Public Shared LastMemLog As String
	Public Shared Sub TH()
		
		Dim timing As Integer
		' CPU usage
		
		Do While ThreadTime > 0 AndAlso Thread.CurrentThread Is Corrente
			
			' Memory Usage
			PerformanceLog.AvailableMemory(Phis, virtu)
			' Scales by 1000 with Math.Round's round-half-to-even, e.g. 2,500,500 bytes gives
			' 2500.5, which rounds to 2500.
			Phis = System.Math.Round(Phis / 1000)
			virtu = System.Math.Round(virtu / 1000)
			
			' Send Message
			If LogDetail = 6 Then
				
				' getTiming returns a String; with Option Strict Off it is converted to Integer
				' here.
				timing = PerformanceLog.getTiming(False)
				
				' The CPU percentage rides in the message number: 37% sends 7038, the first sample
				' sends 7001, and an out-of-range total (-1) sends 7000. wParam carries physical
				' memory and lParam virtual memory.
				MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(CType(mHwnd, IntPtr), 7001 + timing, Phis, virtu))
			Else
				LastMemLog = PerformanceLog.getTiming(True)
				MyMessageWindow.SendMessage(MyMessageWindow.CreateMessage(CType(mHwnd, IntPtr), 7200, Phis, virtu))
			End If
			
			' StopLog can zero ThreadTime after the loop test; the loop then skips the sleep and
			' ends.
			timing = CInt(ThreadTime)
			If timing > 0 Then
				
				Thread.Sleep(timing)
			Else
				ThreadTime = 0
			End If
			
		Loop 
		
	End Sub
End Class
''' <summary>
''' Wraps coredll.dll memory and thread-time calls. processList is shared and persists across
''' getTiming calls.
''' </summary>
Friend Class PerformanceLog
	
	Private OldResList() As Double

       Private Declare Function GlobalMemoryStatus Lib "coredll.dll" (ByRef lpBuffer As MEMORYSTATUS) As Integer


       ''' <summary>
       ''' Field order and widths must match the native MEMORYSTATUS layout, because the structure
       ''' is filled by reference.
       ''' </summary>
       Public Structure MEMORYSTATUS
           Public dwLength As UInt32
           Public dwMemoryLoad As UInt32
           Public dwTotalPhys As UInt32
           Public dwAvailPhys As UInt32
           Public dwTotalPageFile As UInt32
           Public dwAvailPageFile As UInt32
           Public dwTotalVirtual As UInt32
           Public dwAvailVirtual As UInt32
       End Structure


       Private Structure MEMORYSTATUSEX
           Public dwLength As UInt32
           Public dwMemoryLoad As UInt32
           Public ullTotalPhys As UInt64
           Public ullAvailPhys As UInt64
           Public ullTotalPageFile As UInt64
           Public ullAvailPageFile As UInt64
           Public ullTotalVirtual As UInt64
           Public ullAvailVirtual As UInt64
           Public ullAvailExtendedVirtual As UInt64
       End Structure

       ' CPU Usage Support

       Private Declare Function GetThreadTimes Lib "coredll.dll" (ByVal p As UInt32, ByRef NewThC As UInt64, ByRef NewThE As UInt64, ByRef NewThK As UInt64, ByRef NewThU As UInt64) As Boolean

       Private Declare Function SetProcPermissions Lib "coredll.dll" (ByVal p As UInt32) As UInt32

       Private Declare Function GetCurrentPermissions Lib "coredll.dll" () As UInt32

	Public Shared mytimer As Long = 1000

       ''' <summary>
       ''' The unsigned 32-bit fields are widened into the Long arguments, and a nonzero rc gives
       ''' True.
       ''' </summary>
       Public Shared Function AvailableMemory(ByRef Physic As Long, ByRef [Virtual] As Long) As Boolean


           Dim mystatus As MEMORYSTATUS
           Dim rc As Integer

           rc = GlobalMemoryStatus(mystatus)
           Physic = mystatus.dwAvailPhys
           [Virtual] = mystatus.dwAvailVirtual

           If rc Then
               Return True
           Else
               Return False
           End If
           
       End Function

       ' CPU Usage
       Private Shared LastTime As Double = 0.0

       Private Shared processList As New ArrayList

       ''' <summary>
       ''' Adds kernel and user time for each thread whose GetThreadTimes call succeeds, in
       ''' 100-nanosecond units. Threads whose query fails add nothing.
       ''' </summary>
       Private Shared Function Getcpu(ByVal thList As ArrayList) As Long

           Dim idx As Integer
           Dim timesum As Long = 0

           Dim creationTime As Int64
           Dim exitTime As Int64
           Dim kernelTime As Int64
           Dim userTime As Int64

           For idx = 0 To thList.Count - 1

               creationTime = 0
               exitTime = 0
               kernelTime = 0
               userTime = 0

               Dim rett As Boolean = GetThreadTimes(CType(thList(idx), ThreadEntry).ThreadID, creationTime, exitTime, kernelTime, userTime)

               If rett Then timesum = timesum + kernelTime + userTime

           Next

           Return timesum
       End Function

       Public Shared Function getTiming(ByVal verbose As Boolean) As String

           Dim currentPermission As UInt32
           Dim Newpermission As UInt32

           Dim firstSample As Boolean

           ' get for once process
           Dim idx As Integer
           Dim idx2 As Integer
           Dim thidx As Integer

           Dim ExitflagProc As Boolean
           Dim snapshot As System.Collections.ArrayList
           Dim CPU As Double
           Dim TotalCPU As Double
           Dim StringCurrent As String


           ' find  current  permission

           currentPermission = GetCurrentPermissions()

           firstSample = False

           ' get admin permission
           ' Testet weder mit Pocket PC 2003 noch mit Wizz5 bzw. Smartphone 2003
           SetProcPermissions(&HFFFFFFFFUI)
           Newpermission = GetCurrentPermissions()


           ' This list is consumed by the reconcile loop below, which removes every process
           ' already known.
           snapshot = ProcessEntry.GetProcess

           Dim processCount As Integer = processList.Count
           ' An empty processList means there is no earlier sample, so the deltas are totals since
           ' process start and the result is forced to 0.
           If processCount = 0 Then firstSample = True

           ' pulisce
           For idx = 1 To processCount
               ' Walks backwards so that RemoveAt does not shift entries still to visit. With
               ' processList [A,B] and snapshot [B,C], B matches and leaves the snapshot, A is
               ' dropped and C is appended, giving [B,C].
               thidx = (processCount - idx)
               ExitflagProc = False
               For idx2 = 1 To snapshot.Count
                   If CType(snapshot(idx2 - 1), ProcessEntry).ProcessID() = CType(processList(thidx), ProcessEntry).ProcessID Then
                       snapshot.RemoveAt(idx2 - 1)
                       ExitflagProc = True
                       Exit For
                   End If
               Next

               If ExitflagProc = False Then

                   processList.RemoveAt(thidx)
               End If
           Next
           For idx = 1 To snapshot.Count
               processList.Add(snapshot(idx - 1))
           Next

           StringCurrent = ""
           TotalCPU = 0
           CPU = 0
           For idx = 0 To processList.Count - 1
               Dim liLocalValue As Long
               liLocalValue = Getcpu(ThreadEntry.GetThreads(CType(processList(idx), ProcessEntry).ProcessID()))

               Dim liDelta As Long

               liDelta = liLocalValue - CType(processList(idx), ProcessEntry).LastTime()

               ' Stored so the next call measures only the time used after this sample.
               CType(processList(idx), ProcessEntry).LastTime = liLocalValue


               ' Ticks of 100 ns divided by 100 and then by the interval in ms give a percentage.
               ' For example, 2,000,000 ticks over 1000 ms gives 20.
               TotalCPU = TotalCPU + (liDelta / 100) / mytimer
               CPU = (liDelta / 100) / mytimer

               If CPU > 0 Then StringCurrent = StringCurrent & CType(processList(idx), ProcessEntry).ExeFile & " (" & CPU.ToString & ") - "
           Next

           ' Dropping two characters removes the final "- " and leaves one trailing space.
           If Len(StringCurrent) > 2 Then
               StringCurrent = Left(StringCurrent, Len(StringCurrent) - 2)

           End If


           StringCurrent = ("Total (" & TotalCPU.ToString & ") - " & StringCurrent)

           ' Restores the permissions read at the start, once every thread query under the widened
           ' set is done.
           SetProcPermissions(currentPermission)


           ' Numeric returns become text such as "0", "37" or "-1", because the function returns
           ' String.
           If firstSample Then
               Return 0
           Else
               ' A total outside 0 to 100 happens when the real gap between calls differs from
               ' mytimer, and it is reported as -1 in non-verbose mode.
               If TotalCPU >= 0 And TotalCPU <= 100 Then
                   If verbose Then Return StringCurrent

                   Return CInt(TotalCPU)

               Else
				
                   If verbose Then Return StringCurrent

                   Return -1
				
               End If
           End If

       End Function
   End Class
