' Rule action that adds tags to the entity the context resolves for this node. A tag named on the
' node itself is checked once when the rule is built and again on each run. Without a name, each
' sub-term except "depth" is evaluated at run time as a tag name.
Imports System.Linq
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Tags

Namespace Library
  Friend NotInheritable Class EntityAddTag
    Inherits ActionBase

    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("ent-tag-add", {"ent-add-tag"}, 0, Integer.MaxValue, 0, 0)
        RegisterStringTerm("depth")
      End Sub

      Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Action
        Return New EntityAddTag(node)
      End Function

    End Class

    Private ReadOnly TagName As String

    ''' <summary>
    ''' With a named node the tag must already exist, so an unknown name fails when the rule is
    ''' built rather than on first run. Nodes without a name leave TagName as Nothing, which selects
    ''' the sub-term path in Execute.
    ''' </summary>
    Private Sub New(node As TreeNode)

      MyBase.New(node)

      If node.HasName() Then
        TagName = node.GetName()
        If Tag.Exists(TagName) Then Return
        Throw New RuleException(node, "Tag not found: {0}", TagName)
      End If

    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control

      Dim etx = DirectCast(ctx, EntityContext)
      Dim ent = etx.GetEntity(Node)

      ' No entity for this node is not an error; the action does nothing and lets the rule go on.
      If ent Is Nothing Then Return Control.Continue

      If TagName IsNot Nothing Then

        If Not Tag.Exists(TagName) Then
          Throw New RuleException(Node, "Tag not found: {0}", TagName)
        Else
          ent.Tags.Add(TagName)
        End If

        Return Control.Continue

      End If

      ' Tags are added one at a time. If a later name is unknown, the exception is raised after
      ' earlier tags in the list have already been added to the entity.
      For Each item In Node.SubTerms.Where(Function(t) t.Keyword <> "depth")
        Dim name = item.GetString(ctx)
        ' Blank results are skipped, so an expression that yields empty or whitespace adds nothing
        ' instead of failing.
        If String.IsNullOrWhiteSpace(name) Then Continue For
        If Not Tag.Exists(name) Then
          Throw New RuleException(item.Node, "Tag not found: {0}", name)
        End If
        ent.Tags.Add(name)
      Next

      Return Control.Continue

    End Function

  End Class
End Namespace
