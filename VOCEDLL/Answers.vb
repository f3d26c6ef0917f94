Imports System.Security.Cryptography
Imports System.Collections

Public Class Answers
    Inherits ArrayList
    ''' <summary>
    ''' Returns the first rule whose Wordfrom matches, or Nothing; an item that is not an Answer
    ''' makes the loop throw.
    ''' </summary>
    Public Function Check(ByVal Stringa As String) As VOCEDLL.Answer
        'controllo se
        For Each element As Answer In Me
            If element.Wordfrom = Stringa Then Return element
        Next
        Return Nothing


    End Function
End Class


Public Class RegexTTS_list
    Inherits ArrayList
    ''' <summary>
    ''' Returns the first rule whose CheckRule matches, or Nothing.
    ''' </summary>
    Public Function Check(ByVal Stringa As String) As VOCEDLL.RegexTTS
        'controllo se
        For Each element As RegexTTS In Me
            If element.CheckRule = Stringa Then Return element
        Next
        Return Nothing


    End Function
End Class


Public Class Answer
    Public Wordfrom As String = "" 'String to analize
    Public attheend As Boolean = False 'IF is to put at the end of phrase
    Public WordTo As String = "" 'String to be placed in substitution
    Public ASKConfirm As Boolean = False 'if ask CONFIRM
    Public AutoEnter As Boolean = False 'if auto enter at the end of phrase
    Public NoAutoenter As Boolean = False 'if disable auto enter at the end of phrase
    Public NewType As String
End Class



Public Class RegexTTS

    ''' <summary>
    ''' Starts as Nothing, which VB string comparison treats as equal to "".
    ''' </summary>
    Public CheckRule As String
    Public ReplaceString As String

End Class
