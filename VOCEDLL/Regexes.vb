''' <summary>
''' An untyped list of Regex records. Check returns the first entry whose name equals the given
''' string, or Nothing when no entry matches.
''' </summary>
Public Class Regexes
     Inherits ArrayList
     Public Function Check(ByVal Stringa As String) As Regex
          
          Dim elem As Regex
          ' Each element is cast to Regex, so any other object in the list makes the loop throw.
          For Each elem In Me
               If elem.name = Stringa Then
                    Return elem
               End If
          Next
          Return Nothing
     End Function
    
End Class

''' <summary>
''' Record with empty-string and zero defaults, so its fields are never Nothing after construction.
''' </summary>
Public Class Regex
     Public name As String
     Public rule As String
     Public regex As String
     Public checkrule As Integer
     Public ActiveBoth As Boolean
     Public Sub New()
          name = ""
          rule = ""
          regex = ""
          checkrule = 0
          ActiveBoth = False
     End Sub
End Class
