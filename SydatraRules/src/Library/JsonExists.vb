Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

  ''' <summary>
  ''' Yields True when the path resolves to a token and False otherwise, never Nothing.
  ''' </summary>
  Friend NotInheritable Class JsonExists : Inherits BooleanTerm

    ''' <summary>
    ''' The token reference is built once per node and reused on every evaluation, so only the
    ''' context changes between calls.
    ''' </summary>
    Private ReadOnly Ref As JTokenRef

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
    End Sub

    Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
      ' Resolution is handed to the token reference against the current context; a path that
      ' matches nothing gives Nothing here.
      Dim t As JToken = Ref.SelectToken(ctx)
      Return t IsNot Nothing
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("json-exists", 0, 2)
        Me.RegisterStringTerm("id")
        Me.RegisterStringTerm("path")
        Me.OnlyLocalTerms = True
      End Sub

      ''' <summary>
      ''' Each call builds a new term, and its constructor builds a separate token reference from
      ''' the given node.
      ''' </summary>
      Public Overrides Function Create(node As TreeNode) As Term
        Return New JsonExists(node)
      End Function

    End Class

  End Class

End Namespace
