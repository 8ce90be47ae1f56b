' Reads a column rule node into read-only settings: a column ID, a non-negative depth, an optional
' slash-separated reference path, a sort direction, and optional get and item identifiers. The
' term cannot be read as a string, and any attempt to do so throws a RuleException naming its
' keyword. Its nested Factory builds the term from a tree node through one shared instance.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Queries

  '''<summary>An element access term.</summary>
  '''<example>(column id="{GUID}")</example>
  Friend NotInheritable Class ColumnTerm
    Inherits StringTerm

#Region " Properties "

    Friend ReadOnly Property ID As String

    Friend ReadOnly Property Depth As Integer

    Friend ReadOnly Property RefIDs As List(Of String)

    Friend ReadOnly Property Ascending As Boolean

    Friend ReadOnly Property GetID As String

    Friend ReadOnly Property ItemID As String

#End Region

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Me.ID = node.GetID(Of Extensions.ExtensionColumn)()
      ' A negative depth is raised to 0, and a missing depth also counts as 0.
      Me.Depth = Math.Max(0, node.GetInteger("depth", 0))
      Dim value = node.GetString("using", Nothing)
      If Not String.IsNullOrEmpty(value) Then
        Me.RefIDs = value.Splitter("/"c).ToList()
        ' A using value that splits into no IDs, such as one made only of slashes, is rejected.
        If Me.RefIDs.Count = 0 Then Throw New RuleException(node, "Invalid using path: {0}", value)
      End If
      ' Ascending unless the node names another direction.
      Me.Ascending = node.GetEnum(Of Direction)("direction", Direction.Ascending) = Direction.Ascending
      ' Get and item stay Nothing when absent, so an absent value can be told apart from an empty
      ' one.
      If node.Contains("get") Then
        Me.GetID = node.GetString("get")
      End If
      If node.Contains("item") Then
        Me.ItemID = node.GetString("item")
      End If
    End Sub

    Protected Overrides Function GetStringValue(ctx As Context) As String
      Throw New RuleException(Me.Node, "({0}) is not supported in this context.", KeyWord)
    End Function

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Shared ReadOnly Property Instance As New Factory

      Friend Sub New()
        MyBase.New("column", 0, 0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New ColumnTerm(node)
      End Function

    End Class 'Factory

  End Class 'ColumnTerm

End Namespace
