' A software countdown that an outside caller drives by calling Tick. Each Tick lowers the
' counter, and when it reaches zero Expired is raised and the counter is reloaded from Interval.
' Setting Enabled to True reloads the counter only if the timer was off, so re-enabling a running
' timer keeps its progress.
Option Strict On
Friend Class MyTimer
     'Event and variables
     Public Event Expired()
     Public Interval As Integer
     Private m_enabled As Boolean
     Private m_interval As Integer
     'Methods and properties
     Public Property Enabled() As Boolean
          Get
               Return m_enabled
          End Get
          Set(ByVal Value As Boolean)
               If Value = True Then
                    If Not m_enabled Then
                         m_enabled = True
                         m_interval = Me.Interval
                    End If
               Else
                    m_enabled = False
                    m_interval = Me.Interval
               End If
          End Set
     End Property
     
     Public Sub Tick()
          ' With Interval = 3, three Ticks give 2, 1 and 0, so Expired fires on the third Tick and
          ' the count restarts at 3.
          m_interval = m_interval - 1
          If m_interval = 0 Then
               RaiseEvent Expired()
               m_interval = Me.Interval
          End If
          ' With an Interval of 0 or less the counter goes negative and is clamped to 0. Each
          ' later Tick then gives -1 again, so Expired is not raised.
          If m_interval < 0 Then m_interval = 0
     End Sub
     
End Class
