' Thin wrapper over two vo-ce.dll exports. Start passes the stored window handle and the
' STARTSPEAK text of the Parameter given at construction to startRDP, and Close calls stopRDP.
Imports Microsoft.WindowsCE.Forms
Public Class m_RDP
     Private m_hwnd As IntPtr
     Private m_lastspoken As String
     Private m_par As Parameter
     
     ''' <summary>
     ''' Only the Parameter reference is kept, so if the caller later reassigns its variable, this
     ''' object does not see it.
     ''' </summary>
     Protected Friend Sub New(ByVal hwnd As IntPtr, ByRef par As Parameter)
          m_hwnd = hwnd
          m_par = par
     End Sub

     Private Declare Function startRDP Lib "vo-ce.dll" (ByVal hMem As IntPtr, ByVal Str As StringPtr, ByVal lenString As Integer) As Integer
    
     Public Sub Start()
          
          Dim tmp As New StringPtr(m_par.STARTSPEAK)
          ' The length passed is Len of the original string, which is 0 when STARTSPEAK is
          ' Nothing.
          startRDP(m_hwnd, tmp, Len(m_par.STARTSPEAK))
     End Sub

     Private Declare Function stopRDP Lib "vo-ce.dll" () As Integer
    
     Public Sub Close()
          
          stopRDP()
     End Sub
     
End Class
