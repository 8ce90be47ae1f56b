' A decimal term that reads and writes one key of a named map. The map is found through
' ctx.Maps.GetMap using either a fixed id or an id term, and the key is evaluated on every call
' and must not be blank.
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class MapDecimal : Inherits DecimalTerm

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly KeyTerm As Term

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      IDTerm = node.GetTerm("id", False)
      ' An id term takes precedence over a fixed id; ID stays Nothing when the term is present.
      If IDTerm Is Nothing Then ID = node.GetID()
      KeyTerm = node.GetTerm("key", True)
    End Sub

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
      Dim map As Map = ctx.Maps.GetMap(Node, ID, IDTerm)
      Dim key As String = GetKey(ctx)
      Dim val As Decimal? = that.GetDecimal(ctx)
      ' A null value from the source term is stored as Nothing, so the key stays present in the
      ' map.
      If val IsNot Nothing Then
        map(key) = val.Value
      Else
        map(key) = Nothing
      End If
    End Sub

    Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
      Dim map As Map = ctx.Maps.GetMap(Node, ID, IDTerm)
      Dim key As String = GetKey(ctx)
      Dim val As Object = Nothing
      ' A missing key and a stored Nothing both give a null decimal.
      If Not map.TryGetValue(key, val) Then Return Nothing
      If val Is Nothing Then Return Nothing
      ' CDec converts whatever another map term stored: a Long 5 gives 5D, and a Boolean True
      ' gives -1D under Visual Basic rules.
      Return CDec(val)
    End Function

    Private Function GetKey(ctx As Context) As String
      Dim key As String = KeyTerm.GetString(ctx)
      ' Blank keys are rejected rather than used as an empty-string key.
      If String.IsNullOrWhiteSpace(key) Then _
        Throw New RuleException(KeyTerm.Node, "Key term must have a value.")
      Return key
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("map-decimal", 1, 2)
        Me.RegisterStringTerm("id")
        Me.RegisterStringTerm("key")
        Me.OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New MapDecimal(node)
      End Function

    End Class

  End Class

End Namespace
