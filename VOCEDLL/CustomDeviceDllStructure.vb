''' <summary>
''' Plain data holders: a byte buffer with its length, and signal readings.
''' </summary>
Public Class CustomDeviceDllStructure
    Public length As Long
    Public buf() As Byte
End Class
Public Class Signals_levels
    Public Signal As Long
    Public SNR As Long
    Public time As Long
End Class
