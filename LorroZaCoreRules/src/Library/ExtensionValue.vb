' Supplies rule terms that read a value through a column of the current entity: the value of a
' single-select list item, or the id, login name, display name or email of a referenced user. Each
' term gets its column either from an "id" sub-term evaluated on every call or from a fixed column
' id read once at construction. It then asks the EntityContext for the column, its data access
' object and the stored value, using the node's old-value flag. The user id and user name terms
' also implement AssignTo and write a user id back into the column after looking that user up.
' Each class has a nested Factory that registers its rule key and named sub-terms and builds the
' term from a TreeNode.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Library
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library

    ''' <summary>
    ''' Shared base for single-select terms: the constructor stores how to find the column and the
    ''' list item, and GetItem resolves both against the context on each evaluation.
    ''' </summary>
    Friend MustInherit Class SingleSelectStringTerm
        Inherits StringTerm

        Protected Sub New(node As TreeNode)
            MyBase.New(node)

            ' A named "id" sub-term takes precedence, and a fixed column id is read from the node
            ' only when that sub-term is absent. So at most one of IDTerm and ID is set, and
            ' LoadSingleSelectColumn gets both and works with whichever one is present.
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID(Of SingleSelectListColumn)()
            End If

            ' The item reference follows the same rule: an "item" sub-term wins, otherwise a fixed
            ' item id is taken from the node.
            Me.ItemTerm = node.GetTerm("item", False)
            If Me.ItemTerm Is Nothing Then
                Me.ItemID = node.GetItemID()
            End If

            ' Captured once, so every evaluation of this term reads the same side, old or current,
            ' of the stored value.
            Me.OldValue = node.UseOldValue
        End Sub

        Protected Function GetItem(ctx As Context) As SelectionListItem
            ' CType to a class type throws InvalidCastException if the rule runs under any context
            ' other than an EntityContext.
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadSingleSelectColumn(Me.Node, Me.ID, Me.IDTerm)
            ' The item id is resolved separately from the column, and both are then passed to
            ' LoadListItem together with the old-value flag.
            Dim itemID = etx.GetItemID(Me.Node, Me.ItemID, Me.ItemTerm)

            Return etx.LoadListItem(Me.Node, col, itemID, Me.OldValue)
        End Function

        Protected ReadOnly ID, ItemID As String
        Protected ReadOnly IDTerm, ItemTerm As Term
        Protected ReadOnly OldValue As Boolean

    End Class

    Friend NotInheritable Class SingleSelectValueTerm
        Inherits SingleSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim item = Me.GetItem(ctx)
            ' A missing item and a blank value both give Nothing, so a value of "" or "  " is
            ' never returned; for example an item whose Value is " " yields Nothing.
            Return If(String.IsNullOrWhiteSpace(item?.Value), Nothing, item.Value)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' The last number equals the number of named sub-terms registered below (id, item,
                ' depth), and the user factories follow the same pattern with 2 for id and depth.
                MyBase.New("ext-ssl-value", 0, 3)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("item")
                Me.RegisterStringTerm("depth")
                ' Set on every factory in this file.
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SingleSelectValueTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Reads the display name of the user whose id is stored in a user column.
    ''' </summary>
    Friend NotInheritable Class UserRefFullNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID(Of UserColumn)()
            End If

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = CType(ctx, EntityContext)

            ' Resolution chain: column, then data access object, then stored id, then user, then
            ' DisplayName; any missing link ends it early with Nothing.
            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            If dal Is Nothing Then Return Nothing

            ' The stored value is read from the old or current side, depending on the flag
            ' captured at construction.
            Dim ID = dal.GetObject(col, Me.OldValue)
            If ID Is Nothing Then Return Nothing

            ' A stored value that cannot be converted to Integer makes CType throw rather than
            ' return Nothing.
            Dim usr = User.Load(CType(ID, Integer))
            If usr Is Nothing Then Return Nothing

            Return usr.DisplayName
        End Function

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-full-name", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefFullNameTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Integer term over a user column that can be read and assigned: reading returns the stored
    ''' id, and assigning validates the id against the user store.
    ''' </summary>
    Friend NotInheritable Class UserRefIdTerm
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID(Of UserColumn)()
            End If

            Me.OldValue = node.UseOldValue
        End Sub

        ''' <summary>
        ''' Evaluates the assigned term as an integer and stores it only if a user with that id
        ''' loads. For example, if it yields 42 and User.Load(42) returns Nothing, the column is
        ''' cleared instead of holding 42.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            ' Without a data access object the assignment is skipped, and the assigned term is not
            ' evaluated at all.
            If dal Is Nothing Then Return

            Dim userID = that.GetInteger(ctx)
            ' A null integer clears the column.
            If Not userID.HasValue Then
                dal.SetObject(col, Nothing)
            Else
                Dim usr = User.Load(userID.Value)
                If usr IsNot Nothing Then
                    ' Stores the loaded user's Id rather than the raw input value.
                    dal.SetObject(col, usr.Id)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unlike the string user terms, this returns the stored id directly, without checking that
        ''' a user with that id still loads.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            If dal Is Nothing Then Return Nothing

            Dim ID = dal.GetObject(col, Me.OldValue)
            If ID Is Nothing Then Return Nothing

            Return CType(ID, Integer)
        End Function

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-id", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefIdTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Same lookup chain as the display-name term, but returns the user's Email.
    ''' </summary>
    Friend NotInheritable Class UserRefMailTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID(Of UserColumn)
            End If

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            If dal Is Nothing Then Return Nothing

            Dim ID = dal.GetObject(col, Me.OldValue)
            If ID Is Nothing Then Return Nothing

            Dim usr = User.Load(CType(ID, Integer))
            If usr Is Nothing Then Return Nothing

            Return usr.Email
        End Function

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-email", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefMailTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' String term over a user column that can be read as the user's Name and assigned by name.
    ''' </summary>
    Friend NotInheritable Class UserRefNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID(Of UserColumn)()
            End If

            Me.OldValue = node.UseOldValue
        End Sub

        ''' <summary>
        ''' Assignment by name: a null or whitespace name clears the column, a name that
        ''' User.LoadByName finds stores that user's Id, and an unknown name also clears the column.
        ''' For example, assigning "  " clears it without any lookup.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            If dal Is Nothing Then Return

            Dim userName = that.GetString(ctx)
            If String.IsNullOrWhiteSpace(userName) Then
                dal.SetObject(col, Nothing)
            Else
                Dim usr = User.LoadByName(userName)
                If usr IsNot Nothing Then
                    dal.SetObject(col, usr.Id)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = CType(ctx, EntityContext)

            Dim col = etx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal = etx.GetDAL(Me.Node, col)
            If dal Is Nothing Then Return Nothing

            Dim ID = dal.GetObject(col, Me.OldValue)
            If ID Is Nothing Then Return Nothing

            Dim usr = User.Load(CType(ID, Integer))
            If usr Is Nothing Then Return Nothing

            ' Returns Name, whereas the full-name term returns DisplayName for the same stored id.
            Return usr.Name
        End Function

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-name", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefNameTerm(node)
            End Function

        End Class

    End Class

End Namespace
