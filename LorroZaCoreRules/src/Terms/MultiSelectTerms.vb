' Defines string terms that read a multi-select list column through an EntityContext and join one
' property of its items into a comma-separated string. MultiSelectStringTerm holds the column and
' item lookup shared by the three concrete terms. Those terms differ only in the item property
' they join: Value, Label or CustomId. Each is built by its nested Factory under its own name.
' Every evaluation resolves the column, loads the items for the current item ID and old-value
' flag, then joins the non-blank properties, returning Nothing when none remain.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules

Imports LorroZa.Core.Extensions
Imports Sydatra.Rules.Internals.FilteringCondition
Imports LorroZa.Core

Namespace Terms

    MustInherit Class MultiSelectStringTerm
        Inherits StringTerm

        Protected ReadOnly ID As String
        Protected ReadOnly IDTerm As Term
        Protected ReadOnly ItemID As String
        Protected ReadOnly ItemTerm As Term
        Protected ReadOnly OldValue As Boolean

        ''' <summary>
        ''' Either the 'id' sub-term or the fixed column ID is used, never both. Without named 'id'
        ''' and 'item' terms, the first positional sub-term supplies the item. With an 'id' term but
        ''' no 'item' term, the item ID is taken from the node.
        ''' </summary>
        Protected Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of MultiSelectListColumn)()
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
        ''' A blank result from the item term is passed on unchanged. What a blank or Nothing ID
        ''' selects is left to LoadListItems.
        ''' </summary>
        Protected Function GetItemID(ByVal ctx As Sydatra.Rules.Context) As String
            If ItemTerm Is Nothing Then
                Return ItemID
            Else
                Return ItemTerm.GetString(ctx)
            End If
        End Function
    End Class

    NotInheritable Class MultiSelectValueTerm
        Inherits MultiSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-msl-value", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MultiSelectValueTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' The item ID is evaluated on every call, so an item term can pick a different item in
            ' each context.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            ' Blank values are dropped before joining, so no empty entries appear between commas.
            ' For example, values 'a', '' and 'b' give 'a,b'.
            Dim strValue = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Value)).
                                      Select(Function(item) item.Value))

            ' An empty join, from no items or only blank values, is reported as Nothing rather
            ' than an empty string.
            If String.IsNullOrWhiteSpace(strValue) Then Return Nothing
            Return strValue
        End Function
    End Class

    NotInheritable Class MultiSelectLabelTerm
        Inherits MultiSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-msl-label", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MultiSelectLabelTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' Loading follows the same path as the value term, so both terms select the same items
            ' for the same context.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            ' Labels are joined as they are, with no quoting, so a label containing a comma reads
            ' like two entries.
            Dim strValues = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Label)).
                                      Select(Function(item) item.Label))

            ' Nothing again stands for no non-blank labels.
            If String.IsNullOrWhiteSpace(strValues) Then Return Nothing
            Return strValues
        End Function
    End Class

    NotInheritable Class MultiSelectIDTerm
        Inherits MultiSelectStringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory
            Friend Sub New()
                MyBase.New("ext-msl-id", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New MultiSelectIDTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            ' CustomId is read from the same loaded items as Value and Label.
            Dim items = etx.LoadListItems(Node, col, GetItemID(ctx), OldValue)

            Dim separator = ","
            ' Items without a CustomId are skipped, so the result can list fewer IDs than there
            ' are selected items.
            Dim strValue = String.Join(separator,
                                items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.CustomId)).
                                      Select(Function(item) item.CustomId))

            If String.IsNullOrWhiteSpace(strValue) Then Return Nothing
            Return strValue
        End Function
    End Class

End Namespace
