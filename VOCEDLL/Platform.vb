Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.WindowsCE.Forms

Public Class Platform
     'SIP 
     Public Shared sip As New InputPanel

     Public Shared Sub EnableSip()

         Try

             sip.Enabled = True

         Catch ex As Exception


         End Try

     End Sub

     ''' <summary>
     ''' The disposed panel is replaced by a new one, so EnableSip can show it again.
     ''' </summary>
     Public Shared Sub DisableSip()
         Try
             sip.Enabled = False
             sip.Dispose()
             sip = New InputPanel
         Catch ex As Exception
         End Try
     End Sub
 End Class
