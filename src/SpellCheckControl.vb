Imports System.Drawing
Imports System.Text.RegularExpressions

''' <summary>
''' Finds the misspelled words of a text through a Hunspell object, late bound.
''' </summary>
Public Class SpellCheckControl

    Dim myHunspell As Object
    Dim myText As String = ""

    ''' <summary>
    ''' With Nothing, spell checking is disabled and no word is misspelled.
    ''' </summary>
    Public Sub New(ByVal hunspell As Object)
        myHunspell = hunspell
    End Sub

    Public Sub SetText(ByVal text As String)
        myText = text
    End Sub

    ''' <summary>
    ''' One range per misspelled word of the text, in order: First is the word's 0-based index.
    ''' A word is a run of letters, an apostrophe between letters staying inside it.
    ''' </summary>
    Public Function GetSpellingErrorRanges() As CharacterRange()
        Dim ranges As New List(Of CharacterRange)
        If myHunspell IsNot Nothing Then
            For Each word As Match In Regex.Matches(myText, "\p{L}+('\p{L}+)*")
                If Not myHunspell.Spell(word.Value) Then ranges.Add(New CharacterRange(word.Index, word.Length))
            Next
        End If
        Return ranges.ToArray()
    End Function

End Class
