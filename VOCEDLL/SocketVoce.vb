''' <summary>
''' Holds the EBCDIC to ASCII table of the E2ATABLE and EBCDIC settings.
''' </summary>
Public Class SocketVoce
    Public E2A(255) As Byte

    ''' <summary>
    ''' The table is 256 codes of three decimal digits each, in EBCDIC order: "000001002..." maps
    ''' EBCDIC 0 to 0, 1 to 1, 2 to 2.
    ''' </summary>
    Public Sub CreaE2AArray(ByVal table As String)
        Dim cont As Integer
        For cont = 0 To 255
            E2A(cont) = CByte(Mid(table, 1 + cont * 3, 3))
        Next
    End Sub
End Class
