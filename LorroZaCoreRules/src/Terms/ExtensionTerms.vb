' Defines rule terms that read or write an entity's extension columns through an EntityContext,
' each created from a tree node by its nested Factory under its registered name. RowIdTerm reports
' a row ID, SingleSelectedTerm tests or sets which list item a column holds, and
' UserRefFullNameTerm turns a stored user ID into that user's display name. Each evaluation casts
' the incoming context to EntityContext, resolves the column from a fixed ID or an ID term, then
' asks the context for the ExtensionDAL holding that column. A missing DAL gives a neutral result
' (False, Nothing, or no write) rather than an error.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules
Imports LorroZa.Core.Extensions
Imports Sydatra.Rules.Internals.FilteringCondition
Imports LorroZa.Core.Security
Imports LorroZa.Core

Namespace Terms
    NotInheritable Class RowIdTerm
        Inherits IntegerTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("row-id", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New RowIdTerm(node)
            End Function
        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' Returns 0, not Nothing, when the context has no list extension, so callers always get a
        ''' number. Otherwise the row ID comes from the DAO that the context's DAL gives for that
        ''' extension.
        ''' </summary>
        Public Overrides Function GetInteger(ByVal ctx As Sydatra.Rules.Context) As Integer?
            ' DirectCast throws InvalidCastException if any other Context type is passed in.
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ext = etx.GetListExtension()
            If ext Is Nothing Then Return 0
            Dim dao = etx.DAL.GetDAO(ext)
            Return dao.RowID
        End Function
    End Class

    NotInheritable Class SingleSelectedTerm
        Inherits BooleanTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ssl", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New SingleSelectedTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly ItemID As String
        Private ReadOnly ItemTerm As Term
        Private ReadOnly OldValue As Boolean

        ''' <summary>
        ''' The column comes either from an 'id' sub-term, evaluated on each call, or from a fixed
        ''' ID read from the node when no such term exists. The item is found the same way, with one
        ''' exception: if neither named term is given, the first positional sub-term becomes the
        ''' item term. If an 'id' term exists but no 'item' term does, the item ID is read from the
        ''' node even when positional sub-terms exist.
        ''' </summary>
        Private Sub New(ByVal node As TreeNode)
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
            ' This flag is passed to GetObject on every read, and AssignTo does not use it.
            OldValue = node.UseOldValue()
        End Sub

        ''' <summary>
        ''' The mode depends on whether an item is named. With an item, the assigned value is read
        ''' as a boolean that selects or clears that item. Without one, it is read as the item ID
        ''' itself. Example: with item 'red', assigning True stores red's numeric Id and False
        ''' clears the column. With no item, assigning 'red' stores red's Id and assigning a blank
        ''' string clears it.
        ''' </summary>
        Public Overrides Sub AssignTo(ByVal ctx As Sydatra.Rules.Context, ByVal that As Sydatra.Rules.Internals.Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return

            Dim curItemID = GetItemID(ctx)
            If curItemID IsNot Nothing Then
                ChangeState(etx, dal, col, curItemID, that)
            Else
                SelectItem(etx, dal, col, that)
            End If
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            ' No DAL means no stored value, so the column counts as not selected.
            If dal Is Nothing Then Return False
            Dim curItem = dal.GetObject(col, OldValue)
            If curItem Is Nothing Then Return False

            Dim itemID = GetItemID(ctx)
            ' With no item to compare, the test only asks whether any item is selected, so any
            ' stored value gives True.
            If itemID Is Nothing Then Return True
            ' The column stores the selected item's numeric Id, so the named item is looked up and
            ' the Ids are compared. For example, a stored 7 and item 'red' with Id 7 gives True.
            Return CInt(curItem) = etx.LoadListItem(Node, col, itemID).Id
        End Function

        ''' <summary>
        ''' A blank result from the item term becomes Nothing, which sends AssignTo into SelectItem
        ''' mode and GetBoolean into the any-selected test. A fixed ItemID is returned unchanged.
        ''' </summary>
        Private Function GetItemID(ByVal ctx As Sydatra.Rules.Context) As String
            If ItemTerm Is Nothing Then Return ItemID
            Dim id = ItemTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(id) Then Return Nothing
            Return id
        End Function

        Private Sub ChangeState(ByVal etx As EntityContext, ByVal dal As ExtensionDAL, ByVal col As ListColumn, ByVal itemID As String, ByVal that As Term)
            Dim value = that.GetBoolean(etx)
            ' A Nothing result from the assigned term is treated like False and clears the column.
            If value.HasValue AndAlso value.Value Then
                dal.SetObject(col, etx.LoadListItem(Node, col, itemID).Id)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Private Sub SelectItem(ByVal etx As EntityContext, ByVal dal As ExtensionDAL, ByVal col As ListColumn, ByVal that As Term)
            Dim itemID = that.GetString(etx)
            If Not String.IsNullOrWhiteSpace(itemID) Then
                dal.SetObject(col, etx.LoadListItem(Node, col, itemID).Id)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub
    End Class

    NotInheritable Class UserRefFullNameTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-full-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New UserRefFullNameTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of UserColumn)()
            OldValue = node.UseOldValue()
        End Sub

        ''' <summary>
        ''' Each missing step returns Nothing: no DAL, no stored user ID, or no user loaded for that
        ''' ID.
        ''' </summary>
        Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadUserColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing

            Dim curUserID = dal.GetObject(col, OldValue)
            If curUserID Is Nothing Then Return Nothing
            ' CInt throws if the stored object cannot be converted to an integer.
            Dim curUser = User.Load(CInt(curUserID))
            If curUser Is Nothing Then Return Nothing
            Return curUser.DisplayName
        End Function
    End Class
End Namespace
