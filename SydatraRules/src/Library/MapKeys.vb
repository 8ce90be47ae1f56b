Imports System.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    'map-keys		MAP (STRING)					Lists all keys in the map.
    'ID [ID]			String 		This or the current resource		Name of the map.
    'Separator [separator]	String 	`,`			String that separates map keys.
    'Order [order]		ENUM	Ascending, Descending	Ascending		Order of listing of keys.
    Friend NotInheritable Class MapKeys : Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Order As IterateOrder
        Private ReadOnly Separator As String

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' A literal ID from the node is used only when there is no id term.
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID()

            Me.Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
            ' Keys are joined with "," unless a separator is given.
            Me.Separator = node.GetJoinSeparator(",")
        End Sub

        Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)
            ' An empty map yields Nothing, not an empty string.
            If map.Count = 0 Then Return Nothing

            Select Case Me.Order
                Case IterateOrder.Ascending
                    ' Keys are sorted with the default culture-aware string comparison. For
                    ' example, keys b, a, c give "a,b,c".
                    Return String.Join(Me.Separator, map.Keys.OrderBy(Function(k) k))
                ' Any order other than Ascending sorts descending; the same keys give "c,b,a".
                Case Else
                    Return String.Join(Me.Separator, map.Keys.OrderByDescending(Function(k) k))
            End Select
        End Function

        Friend NotInheritable Class Factory : Inherits TermFactory
            Friend Sub New()
                MyBase.New("map-keys", 0, 1)
                Me.RegisterStringTerm("id")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MapKeys(node)
            End Function
        End Class
    End Class

    'map-int		MAP (INTEGER)					Retrieves the integer at the given key from the map.
    'ID [id]			String 	This or the current resource		Name of the map. This can be omitted if the current term is in a resource.
    'key [key]		String 				Name of the key.
    Friend NotInheritable Class MapInteger : Inherits IntegerTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly KeyTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID()
            Me.KeyTerm = node.GetTerm("key", True)
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)

            Dim key As String = Me.GetKey(ctx)

            ' A null integer is stored as Nothing under the key rather than removing it, so the
            ' key stays present.
            Dim n As Nullable(Of Integer) = that.GetInteger(ctx)
            If n.HasValue Then
                map.Item(key) = n.Value
            Else
                map.Item(key) = Nothing
            End If
        End Sub

        Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Nullable(Of Integer)
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)

            Dim key As String = Me.GetKey(ctx)

            Dim value As Object = Nothing
            ' A missing key and a key holding Nothing both read as null.
            If map.TryGetValue(key, value) = False Then Return Nothing
            If value Is Nothing Then Return Nothing
            ' The stored object is converted by VB rules. For example, text "12" written by
            ' map-string reads as 12, while non-numeric text throws InvalidCastException.
            Return CType(value, Integer)
        End Function

        Private Function GetKey(ByVal ctx As Context) As String
            Dim keyval As String = Me.KeyTerm.GetString(ctx)
            ' Reads and writes share this rule: a null, empty or whitespace key throws.
            If String.IsNullOrWhiteSpace(keyval) Then
                Throw New RuleException(Me.KeyTerm.Node, "Key term must have a value.")
            End If

            Return keyval
        End Function

        Friend NotInheritable Class Factory : Inherits TermFactory
            Friend Sub New()
                MyBase.New("map-int", 1, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("key")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MapInteger(node)
            End Function
        End Class
    End Class

    'map-string		MAP (STRING)				Retrieves the string at the given key from the map.
    'ID [id]			String 		This or the current resource	Name of the map. This can be omitted if the current term is in a resource.
    'key [key]		String 			Name of the key.
    Friend NotInheritable Class MapString : Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly KeyTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID()
            Me.KeyTerm = node.GetTerm("key", True)
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)

            Dim key As String = Me.GetKey(ctx)

            ' As in map-int, a null value keeps the key with Nothing as its value.
            Dim s As String = that.GetString(ctx)
            If s IsNot Nothing Then
                map.Item(key) = s
            Else
                map.Item(key) = Nothing
            End If
        End Sub

        Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
            Dim map As Map = ctx.Maps.GetMap(Me.Node, Me.ID, Me.IDTerm)

            Dim key As String = Me.GetKey(ctx)

            Dim value As Object = Nothing
            ' A missing key and a key holding Nothing both read as null.
            If map.TryGetValue(key, value) = False Then Return Nothing
            If value Is Nothing Then Return Nothing
            ' VB conversion lets a number stored by map-int read back as text. For example, 5
            ' reads as "5".
            Return CType(value, String)
        End Function

        Private Function GetKey(ByVal ctx As Context) As String
            Dim keyval As String = Me.KeyTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(keyval) Then
                Throw New RuleException(Me.KeyTerm.Node, "Key term must have a value.")
            End If

            Return keyval
        End Function

        Friend NotInheritable Class Factory : Inherits TermFactory
            Friend Sub New()
                MyBase.New("map-string", 1, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("key")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MapString(node)
            End Function
        End Class
    End Class


End Namespace
