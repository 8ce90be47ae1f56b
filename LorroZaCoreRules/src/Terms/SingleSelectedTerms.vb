' Defines string terms that read a single-select list column through an EntityContext and return
' one property of its items as a string. SingleSelectStringTerm resolves the column and item
' source once per node. The three concrete terms differ only in joining Value, Label or CustomId,
' and each has a nested Factory under its own name. Reading goes through LoadListItems and a comma
' join, as for the multi-select terms, so the old-value flag and item ID are handled in one shared
' place.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules

Imports LorroZa.Core.Extensions
Imports Sydatra.Rules.Internals.FilteringCondition
Imports LorroZa.Core

Namespace Terms

    MustInherit Class SingleSelectStringTerm
        Inherits StringTerm

        Protected ReadOnly ID As String
        Protected ReadOnly IDTerm As Term
        Protected ReadOnly ItemID As String
        Protected ReadOnly ItemTerm As Term
        Protected ReadOnly OldValue As Boolean

        ''' <summary>
        ''' The column type asked of the node is SingleSelectListColumn. Otherwise the setup matches
        ''' the multi-select base: a named 'id' term or a fixed ID, then a named 'item' term, the
        ''' first positional sub-term, or an item ID from the node.
        ''' </summary>
        Protected Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of SingleSelectListColumn)()
            ItemTerm = node.GetTerm("item", False)
            If ItemTerm Is Nothing Then
                If IDTerm Is Nothing AndAlso node.SubTerms.Count > 0 Then
                    ItemTerm = node.SubTerms(0)
                Else
                    ItemID = node.GetItemID()
                End If
            End If
            OldValue = node.UseOldValue()
        End Sub

        ''' <summary>
        ''' Unlike the boolean selected term, a blank result here is not turned into Nothing but
        ''' passed on to LoadListItems.
        ''' </summary>
        Protected Function GetItemID(ByVal ctx As Sydatra.Rules.Context) As String
            If ItemTerm Is Nothing Then
                Return ItemID
            Else
                Return ItemTerm.GetString(ctx)
            End If
        End Function
    End Class

    NotInheritable Class SingleSelectValueTerm
        Inherits SingleSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-ssl-value", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New SingleSelectValueTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' Even for a single-select column, the result is built by a join. When one item comes
            ' back, its value is returned alone, for example 'red', with no separator.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            Dim strValue = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Value)).
                                      Select(Function(item) item.Value))

            ' An empty result means the loaded items had no non-blank value and is returned as
            ' Nothing.
            If String.IsNullOrWhiteSpace(strValue) Then Return Nothing
            Return strValue
        End Function
    End Class

    NotInheritable Class SingleSelectLabelTerm
        Inherits SingleSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-ssl-label", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New SingleSelectLabelTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' The same items are loaded as for the value term, so value and label always describe
            ' the same selection.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            Dim strValues = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Label)).
                                      Select(Function(item) item.Label))

            ' An empty join is returned as Nothing, never as an empty string.
            If String.IsNullOrWhiteSpace(strValues) Then Return Nothing
            Return strValues
        End Function
    End Class

    NotInheritable Class SingleSelectIDTerm
        Inherits SingleSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-ssl-id", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New SingleSelectIDTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' The custom IDs come from the loaded items, not from the numeric Id that the boolean
            ' selected term compares.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            Dim strValue = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.CustomId)).
                                      Select(Function(item) item.CustomId))

            ' Nothing means no loaded item has a non-blank CustomId.
            If String.IsNullOrWhiteSpace(strValue) Then Return Nothing
            Return strValue
        End Function
    End Class

End Namespace
