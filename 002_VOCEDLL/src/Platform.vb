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
     ''' After this, EnableSip acts on the disposed panel and any exception is swallowed.
     ''' </summary>
     Public Shared Sub DisableSip()
         Try
             sip.Enabled = False
             sip.Dispose()
         Catch ex As Exception
         End Try
     End Sub
 End Class
