Imports System.Web
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    'map-remove
    '[REMOVE FROM MAP]
    'Removes the value at the given key from the map.
    'ID [id]		String		Name of the map. This can be omitted if the current term is in a resource.
    'key [key]		String		Name of the key.
    Friend NotInheritable Class MapRemove
        Inherits ActionBase

        ''' <summary>
        ''' ID is used only when no id term is given; GetMap receives both and the term wins when
        ''' present.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly KeyTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID()
            Me.KeyTerm = node.GetTerm("key", True)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)

            Dim key As String = Me.KeyTerm.GetString(ctx)
            ' A key made only of whitespace counts as missing, so it is rejected before anything
            ' is removed.
            If String.IsNullOrWhiteSpace(key) Then Throw New RuleException(Me.KeyTerm.Node, "Key term must have a value.")
            map.Remove(key)

            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("map-remove", 1, 2, 0, 0)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("key")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New MapRemove(node)
            End Function
        End Class
    End Class

End Namespace
