' Builds one comma-separated string from the string values of the node's sub-terms, skipping any
' value that TrimOrNull turns into Nothing. CalendarEventTerm registers it for its required and
' optional attendee lists through the shared Factory.Instance.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports System
Imports System.Text
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class AddressList
  Inherits StringTerm

  Private Sub New(node As TreeNode)
    MyBase.New(node)
  End Sub

  ''' <summary>
  ''' No separator goes before the first kept value, so sub-terms yielding "a" and "b" give "a,b".
  ''' If no value is kept, the result is an empty string, not Nothing.
  ''' </summary>
  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim sb As New StringBuilder
    For Each subTerm As Term In Node.SubTerms
      Dim val As String = subTerm.GetString(ctx)
      val = val.TrimOrNull()
      If val IsNot Nothing Then
        If sb.Length > 0 Then
          sb.Append(",")
        End If
        sb.Append(val)
      End If
    Next
    Return sb.ToString()
  End Function

  Friend NotInheritable Class Factory
    Inherits LocalTermFactory

    Friend Shared ReadOnly Property Instance As New Factory

    Friend Sub New()
      MyBase.New(1, Integer.MaxValue)
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New AddressList(node)
    End Function
  End Class
End Class
End Namespace
