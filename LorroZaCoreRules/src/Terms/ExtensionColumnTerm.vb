' Provides rule terms that read and write typed values in entity extension columns, and report on
' extensions, through an EntityContext. Most terms resolve their column on each evaluation, from
' either a fixed ID taken from the tree node at construction or an "id" sub-term evaluated against
' the context. They then ask the context for a DAL for that column and treat a missing DAL as "no
' value" or "nothing to write". Getters pass the node's old-value flag to GetObject.
' Entity-reference terms read a stored integer, look up the entity and return one of its
' properties. Each nested Factory names the keyword and builds the term from its node.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Terms
    ''' <summary>
    ''' Integer term over one extension column. ID is filled only when the node has no "id"
    ''' sub-term, so at most one of ID and IDTerm is set, and both are handed to
    ''' LoadExtensionColumn.
    ''' </summary>
    Friend NotInheritable Class Int32ColumnTerm
        Inherits IntegerTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        ''' <summary>
        ''' Passed to GetObject on every read. Writes ignore it.
        ''' </summary>
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The named "id" sub-term wins when present, and the column is then chosen per
            ' evaluation instead of once here.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of Int32Column)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' The narrowing conversion needs ctx to be an EntityContext at runtime. Any other
            ' Context fails the cast.
            Dim etx As EntityContext = ctx
            ' Column and DAL are resolved on every call rather than cached, because IDTerm may
            ' yield a different column ID in each context.
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            ' Without a DAL the assignment has no effect and raises no error.
            If dal IsNot Nothing Then
                Dim v = that.GetInteger(ctx)
                ' A null source value clears the column by storing Nothing rather than writing
                ' zero.
                If v.HasValue Then
                    dal.SetObject(col, v.Value)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no DAL or the stored value is Nothing. Otherwise CInt
        ''' converts the boxed value, so a stored Long of 42 yields 42, while a value outside the
        ''' Int32 range throws OverflowException.
        ''' </summary>
        Public Overrides Function GetInteger(ctx As Context) As Integer?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            Return CInt(v)
        End Function

        ''' <summary>
        ''' Registers the "ext-int" keyword and declares "id" as a string sub-term, which the
        ''' constructor reads with GetTerm.
        ''' </summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-int", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Int32ColumnTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Long counterpart of Int32ColumnTerm, with the same column resolution, clear-on-null write
    ''' and Nothing-on-missing read.
    ''' </summary>
    Friend NotInheritable Class Int64ColumnTerm
        Inherits LongTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of Int64Column)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal IsNot Nothing Then
                Dim v = that.GetLong(ctx)
                If v.HasValue Then
                    dal.SetObject(col, v.Value)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Public Overrides Function GetLong(ctx As Context) As Long?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            ' CLng widens a stored Integer without loss and converts other numeric types.
            Return CLng(v)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-long", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Int64ColumnTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' String term over an extension column. Blank input clears the column instead of storing an
    ''' empty string.
    ''' </summary>
    Friend NotInheritable Class StringColumnTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of StringColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal IsNot Nothing Then
                Dim v = that.GetString(ctx)
                ' Whitespace-only text such as "   " stores Nothing, so a later read returns
                ' Nothing, not spaces. Non-blank text is stored exactly as given, without
                ' trimming.
                If Not String.IsNullOrWhiteSpace(v) Then
                    dal.SetObject(col, v)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            ' CStr turns any non-null stored object into text, so a numeric value comes back
            ' formatted as a string.
            Return CStr(v)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-string", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StringColumnTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Treats the column's value as an integer entity id and returns a string produced from the
    ''' "url" template for that entity.
    ''' </summary>
    Friend NotInheritable Class EntityRefDataTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean
        ''' <summary>
        ''' Template read once from the node's "url" attribute and passed unchanged to ReplaceTag on
        ''' each evaluation.
        ''' </summary>
        Private ReadOnly URL As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
            URL = node.GetString("url")
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            ' Entity-reference terms load through LoadEntityColumn, not LoadExtensionColumn, and
            ' constructors resolve the fixed ID with GetID(Of EntityColumn).
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            ' The stored object is converted to an Integer before lookup, so it must hold an id
            ' that fits in Int32.
            Dim val = CInt(v)
            Dim ent = etx.GetEntity(val)
            ' An id with no matching entity returns Nothing instead of throwing.
            If ent Is Nothing Then Return Nothing
            ' Passes the found entity's Id, not the raw stored value, along with the template to
            ' ReplaceTag.
            Return etx.ReplaceTag(Node, URL, ent.Id, 0)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-data", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefDataTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the Description of the entity whose id is stored in the column. A missing DAL, value
    ''' or entity gives Nothing.
    ''' </summary>
    Friend NotInheritable Class EntityRefDescTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            Dim val = CInt(v)
            Dim ent = etx.GetEntity(val)
            If ent Is Nothing Then Return Nothing
            Return ent.Description
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-desc", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefDescTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Integer view of an entity-reference column. Writes go through an entity lookup, and reads
    ''' return the stored id as is.
    ''' </summary>
    Friend NotInheritable Class EntityRefIdTerm
        Inherits IntegerTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx

            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return

            Dim v = that.GetInteger(ctx)
            ' A null input clears the reference and skips the lookup.
            If Not v.HasValue Then
                dal.SetObject(col, Nothing)
                Return
            End If

            ' Only ids that resolve to an entity are stored. Assigning 17 when no entity 17 exists
            ' stores Nothing, clearing any earlier reference.
            Dim ent = etx.GetEntity(v.Value)
            If ent IsNot Nothing Then
                dal.SetObject(col, ent.Id)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Unlike the string projections, this getter does not check that the entity still exists,
        ''' so a stored id whose entity is gone is still returned.
        ''' </summary>
        Public Overrides Function GetInteger(ctx As Context) As Integer?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing

            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing

            Return CInt(v)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-id", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefIdTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the Name of the referenced entity, with the same Nothing cases as the other
    ''' entity-reference terms.
    ''' </summary>
    Friend NotInheritable Class EntityRefNameTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            Dim val = CInt(v)
            Dim ent = etx.GetEntity(val)
            If ent Is Nothing Then Return Nothing
            Return ent.Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefNameTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the Name of the referenced entity's type.
    ''' </summary>
    Friend NotInheritable Class EntityRefTypeNameTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            Dim val = CInt(v)
            Dim ent = etx.GetEntity(val)
            If ent Is Nothing Then Return Nothing
            Return ent.Type.Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-type-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefTypeNameTerm(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Returns the CustomId of the referenced entity's type, unlike EntityRefTypeNameTerm, which
    ''' returns the type's Name.
    ''' </summary>
    Friend NotInheritable Class EntityRefTypeTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of EntityColumn)()
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim v = dal.GetObject(col, OldValue)
            If v Is Nothing Then Return Nothing
            Dim val = CInt(v)
            Dim ent = etx.GetEntity(val)
            If ent Is Nothing Then Return Nothing
            Return ent.Type.CustomId
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-type", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefTypeTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Boolean test for pending changes. The scope depends on the evaluated id: the whole DAL, one
    ''' extension, or one extension column.
    ''' </summary>
    Friend NotInheritable Class ExtChangedTerm
        Inherits BooleanTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            ' GetID is called with Nothing instead of a column type, so the fixed id may name an
            ' extension or a column.
            If IDTerm Is Nothing Then ID = node.GetID(Nothing)
        End Sub

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim extID = GetID(ctx)

            ' A blank or missing id checks for changes anywhere in the DAL.
            If String.IsNullOrWhiteSpace(extID) Then Return etx.DAL.HasChanges()
            ' The presence of a colon picks the scope: "abc" is loaded as an extension, while
            ' "abc:def" is loaded as an extension column.
            If extID.IndexOf(":"c) < 0 Then
                Dim ext = etx.LoadExtension(Node, extID, True)
                Return etx.DAL.HasChanges(ext)
            Else
                ' The id has already been evaluated, so it is passed with a Nothing term to stop
                ' LoadExtensionColumn from evaluating IDTerm again.
                Dim ec = etx.LoadExtensionColumn(Node, extID, Nothing)
                Return etx.DAL.HasChanged(ec)
            End If
        End Function

        ''' <summary>
        ''' Returns the fixed ID or, when an "id" sub-term exists, its string value for this
        ''' context.
        ''' </summary>
        Protected Function GetID(ctx As Context) As String
            If IDTerm Is Nothing Then Return ID Else Return IDTerm.GetString(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-changed", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtChangedTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the Name of the resolved extension column. It never touches a DAL, so no value is
    ''' read.
    ''' </summary>
    Friend NotInheritable Class ExtLabelTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of ExtensionColumn)()
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Return col.Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-label", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtLabelTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the CustomId of the context's list extension, or Nothing when there is none. The
    ''' factory registers no sub-terms.
    ''' </summary>
    Friend NotInheritable Class ExtListTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim ext = etx.GetListExtension()
            If ext Is Nothing Then Return Nothing
            Return ext.CustomId
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-list", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtListTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Tests whether the context's list extension has a given CustomId. A missing extension or a
    ''' blank CustomId yields False, not Nothing.
    ''' </summary>
    Friend NotInheritable Class IsExtListTerm
        Inherits BooleanTerm

        Private ReadOnly TargetID As String
        Private ReadOnly TargetTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' A first positional sub-term takes precedence, and the node's own id is read only
            ' when there are no sub-terms.
            If node.SubTerms.Count > 0 Then
                TargetTerm = node.SubTerms(0)
            Else
                TargetID = node.GetID()
            End If
        End Sub

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim ext = etx.GetListExtension()

            If ext Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(ext.CustomId) Then Return False

            Dim ID = TargetID
            If TargetTerm IsNot Nothing Then
                ID = TargetTerm.GetString(ctx)
                ' A target that evaluates to blank never matches and returns False.
                If String.IsNullOrWhiteSpace(ID) Then Return False
            End If

            ' The comparison is ordinal and ignores case, so "Orders" matches "ORDERS".
            Return String.Equals(ext.CustomId, ID, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-ext-list", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsExtListTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Boolean view of a multi-select list column whose stored value is a list of item ids. It
    ''' tests or changes one item's selection, or the selection as a whole.
    ''' </summary>
    Friend NotInheritable Class MultiSelectedTerm
        Inherits BooleanTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly ItemID As String
        Private ReadOnly ItemTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of MultiSelectListColumn)()
            ' The item is resolved in order: a named "item" sub-term, then the first positional
            ' sub-term when no "id" sub-term exists, else a fixed item id from the node.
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
        ''' With an item, the assigned boolean adds or removes that item. Without one, the assigned
        ''' string is read as a comma-separated list of items to add.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal IsNot Nothing Then
                Dim item = GetItemID(ctx)
                If item IsNot Nothing Then
                    ChangeState(etx, dal, col, item, that)
                Else
                    SelectItems(etx, dal, col, that)
                End If
            End If
        End Sub

        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadListColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing
            Dim value = dal.GetObject(col, OldValue)
            If value Is Nothing Then Return Nothing
            ' The stored object must be an IList(Of Integer). Another type fails this conversion.
            Dim values As IList(Of Integer) = value
            Dim item = GetItemID(ctx)

            ' With no item, the result tells whether anything is selected. An empty list gives
            ' False, while a column with no stored value gives Nothing.
            If String.IsNullOrWhiteSpace(item) Then Return values.Count > 0
            Dim sel = etx.LoadListItem(Node, col, item)
            ' The item key is resolved to a list item, and membership is checked by that item's
            ' Id.
            Return values.Contains(sel.Id)
        End Function

        Private Function GetItemID(ctx As Context) As String
            If ItemTerm Is Nothing Then Return ItemID Else Return ItemTerm.GetString(ctx)
        End Function

        Private Sub ChangeState(etx As EntityContext, dal As ExtensionDAL, col As ListColumn, itemKey As String, that As Term)
            ' Reads with False where the getters pass OldValue, so every edit starts from the
            ' value that GetObject returns for False.
            Dim value As IList(Of Integer) = dal.GetObject(col, False)
            If value Is Nothing Then value = New List(Of Integer)()
            Dim itm = etx.LoadListItem(Node, col, itemKey)
            ' A Nothing boolean takes the Else branch and removes the item. With [3, 5] and item 5
            ' assigned False, [3] is written. Assigning True when 5 is already present writes
            ' nothing.
            If that.GetBoolean(etx) Then
                If Not value.Contains(itm.Id) Then
                    value.Add(itm.Id)
                    dal.SetObject(col, value)
                End If
            Else
                ' Remove returns True only if the id was present, so SetObject runs only when the
                ' list changed.
                If value.Remove(itm.Id) Then dal.SetObject(col, value)
            End If
        End Sub

        ''' <summary>
        ''' A blank string clears the whole selection. Otherwise listed items are added to the
        ''' current selection and none are removed, so [3] plus items resolving to 3 and 7 becomes
        ''' [3, 7].
        ''' </summary>
        Private Sub SelectItems(etx As EntityContext, dal As ExtensionDAL, col As ListColumn, that As Term)
            Dim value = that.GetString(etx)
            If String.IsNullOrWhiteSpace(value) Then
                dal.SetObject(col, Nothing)
            Else
                Dim currentValue As IList(Of Integer) = dal.GetObject(col, False)
                If currentValue Is Nothing Then currentValue = New List(Of Integer)()
                ' Each piece of the comma split is resolved through LoadListItem, and ids already
                ' present are skipped to keep the list free of duplicates.
                For Each item In value.Splitter(","c)
                    Dim itm = etx.LoadListItem(Node, col, item)
                    If Not currentValue.Contains(itm.Id) Then currentValue.Add(itm.Id)
                Next

                ' The list is written back even when no new id was added.
                dal.SetObject(col, currentValue)
            End If
        End Sub

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Registers the "ext-msl" keyword and both named sub-terms, "id" for the column
                ' and "item" for the list item.
                MyBase.New("ext-msl", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("item")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New MultiSelectedTerm(node)
            End Function
        End Class
    End Class
End Namespace
