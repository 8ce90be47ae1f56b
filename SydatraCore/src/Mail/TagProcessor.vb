Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Mail
Public NotInheritable Class TagProcessor

  ''' <summary>
  ''' A tag is a letter followed by letters, digits, hyphens or dots, inside square brackets, e.g.
  ''' [first-name].
  ''' </summary>
  Private Shared ReadOnly TagRegex As New Regex ("\[[a-zA-Z][a-zA-Z0-9\-\.]*\]")

  '' Dictionary mapping tag names to values (tag names should always be lower case)
  Private ReadOnly TagValues As New Dictionary (Of String, String)()

  Public Sub AddTag (ByVal tag As String, value As String)
    ' Lookup is case-sensitive, and adding a tag again replaces its value.
    TagValues (tag) = value
  End Sub

  Public Sub AddTags (ByVal tags As String(), ByVal value As String)
    For Each tag In tags
      AddTag (tag, value)
    Next
  End Sub

  Public Function ReplaceTags (ByVal txt As String) As String

    '' Ignore empty/null text
    If [String].IsNullOrWhiteSpace (txt) Then Return txt

    '' No replacements to make
    If TagValues.Count = 0 Then Return txt

    '' Are there any tags?
    Dim matches = TagRegex.Matches (txt)
    If matches.Count = 0 Then Return txt

    '' Replace any tags found in the dictionary
    Dim sb = New StringBuilder (txt)

    '' We walk it backwards, otherwise the index position of later matches will have changed
    For Index = (matches.Count - 1) To 0 Step - 1

      Dim match = matches (Index)
      ' Strips the brackets: '[name]' gives 'name'.
      Dim tag = match.Value.Substring (1, (match.Value.Length - 2))
      Dim value As String = Nothing

      ' Tags with no value stay in the text unchanged.
      If TagValues.TryGetValue (tag, value) Then
        sb.Remove (match.Index, match.Length)
        sb.Insert (match.Index, value)
      End If

    Next

    Return sb.ToString()

  End Function

End Class
End Namespace
