Imports Sydatra.Rules.Internals

Namespace Library

  ''' <summary>
  ''' A Boolean term that reports whether a key is present in the map found through ctx.Maps.GetMap,
  ''' using either a fixed id or an id term. The key term is evaluated on every call.
  ''' </summary>
  Friend NotInheritable Class MapContains : Inherits BooleanTerm

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly KeyTerm As Term

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      IDTerm = node.GetTerm("id", False)
      If IDTerm Is Nothing Then ID = node.GetID()
      KeyTerm = node.GetTerm("key", True)
    End Sub

    Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
      Dim map As Map = ctx.Maps.GetMap(Node, ID, IDTerm)
      Dim key As String = KeyTerm.GetString(ctx)
      ' Uses the same rule as the map-* getters: a blank key is an error, not a false result.
      If String.IsNullOrWhiteSpace(key) Then _
        Throw New RuleException(KeyTerm.Node, "Key term must have a value.")
      ' Returns True even when the stored value is Nothing, because map terms store a null
      ' assignment as an entry.
      Return map.ContainsKey(key)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("map-contains", 1, 2)
        Me.RegisterStringTerm("id")
        Me.RegisterStringTerm("key")
        Me.OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New MapContains(node)
      End Function

    End Class

  End Class

End Namespace
