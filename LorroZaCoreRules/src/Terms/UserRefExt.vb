Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Terms

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Gets the ID of user stored in the extension.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class UserRefIdTerm
        Inherits IntegerTerm

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID.</summary>
        ''' <remarks>The ID is extension-specific, set in .
        ''' To get a true column ID, the name must be hashed with the group's ID.
        ''' </remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Load the term value from the stored value or the new value?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Prevents a default instance of the <see cref="UserRefIdTerm"/> class from being
        ''' created.</summary>
        ''' <param name="node">The node.</param>
        '''-------------------------------------------------------------------------------------------------
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The column ID can come from an "id" sub-term or from the node itself. The node's ID
            ' is read only when there is no sub-term, so exactly one of ID and IDTerm is set and
            ' LoadUserColumn receives both.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of UserColumn)()
            End If
            ' Fixed at construction, so every evaluation of this instance reads the same side,
            ' stored or new.
            OldValue = node.UseOldValue()
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Assign a value for this term.</summary>
        ''' <param name="ctx">  The context.</param>
        ''' <param name="that"> The value of the term.</param>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' DirectCast throws InvalidCastException outside an EntityContext, so this term only
            ' works in entity rules.
            Dim dc As EntityContext = DirectCast(ctx, EntityContext)

            ' Evaluate the column ID, get the user column (from the current group) and the extension DAL
            Dim col As UserColumn = dc.LoadUserColumn(Node, ID, IDTerm)
            Dim eDAL As ExtensionDAL = dc.GetDAL(Node, col)
            ' With no DAL for this column, the assignment is silently skipped and no error is
            ' raised.
            If eDAL Is Nothing Then Return

            ' Find the user from the value passed in and set it
            Dim userValue As Integer? = that.GetInteger(ctx)
            ' A null input clears the column rather than leaving the previous user in place.
            If Not userValue.HasValue Then
                eDAL.SetObject(col, Nothing)
                Return
            End If

            ' An ID that matches no user clears the column instead of keeping the old value. After
            ' an assignment, the column holds either Nothing or the ID of a user that loaded at
            ' that moment.
            Dim usr As User = User.Load(userValue.Value)
            If usr Is Nothing Then
                eDAL.SetObject(col, Nothing)
                Return
            End If

            ' The ID stored is the one read back from the loaded user, not the raw input value.
            eDAL.SetObject(col, usr.Id)
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the number.</summary>
        ''' <param name="ctx">  The rule context</param>
        ''' <returns>System.Nullable(Of System.Int32).</returns>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Function GetInteger(Ctx As Context) As Integer?
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)

            ' Evaluate the column ID, get the user column (from the current group) and the extension DAL
            Dim col As UserColumn = dc.LoadUserColumn(Node, ID, IDTerm)
            Dim eDAL As ExtensionDAL = dc.GetDAL(Node, col)
            ' With no DAL, the result is Nothing, the same as an unset column.
            If eDAL Is Nothing Then Return Nothing

            ' Get the stored user ID, return NULL if it's not set.
            Dim userIDValue As Object = eDAL.GetObject(col, OldValue)
            If userIDValue Is Nothing Then Return Nothing

            ' Force the ID to an integer
            Dim userID As Integer = CInt(userIDValue)
            ' The stored ID is returned without loading the user, so this can return an ID whose
            ' user no longer loads. The mail and name terms return Nothing in that case.
            Return userID
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-id", 0, 1)
                ' This lets "id" be written as a term, which the constructor picks up through
                ' GetTerm("id").
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefIdTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Gets the email of a user stored with the extension.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class UserRefMailTerm
        Inherits StringTerm

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID.</summary>
        ''' <remarks>The ID is extension-specific, set in .
        ''' To get a true column ID, the name must be hashed with the group's ID.
        ''' </remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Load the term value from the stored value or the new value?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Prevents a default instance of the <see cref="UserRefMailTerm"/> class from being
        ''' created.</summary>
        ''' <param name="node">The node.</param>
        '''-------------------------------------------------------------------------------------------------
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Same rule as the ID term: an "id" sub-term takes precedence over the node's own ID.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of UserColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the email of the stored user.</summary>
        ''' <param name="Ctx">  The context.</param>
        ''' <returns>The user's email, or <c>Nothing</c> if no user is stored.</returns>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)

            ' Evaluate the column ID, get the user column (from the current group) and the extension DAL
            Dim col As UserColumn = dc.LoadUserColumn(Node, ID, IDTerm)
            Dim eDAL As ExtensionDAL = dc.GetDAL(Node, col)
            ' With no DAL, the result is Nothing, the same as when no user is stored.
            If eDAL Is Nothing Then Return Nothing

            ' Get the stored user ID, return NULL if it's not set.
            Dim userIDValue As Object = eDAL.GetObject(col, OldValue)
            ' Two different cases end in Nothing: no stored ID here, and a stored ID whose user no
            ' longer loads below.
            If userIDValue Is Nothing Then Return Nothing

            ' Force the ID to an integer and load the user
            Dim userID As Integer = CInt(userIDValue)
            Dim usr As User = User.Load(userID)
            If usr Is Nothing Then Return Nothing

            ' The user's Email is passed through unchanged and may itself be empty.
            Return usr.Email
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-email", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefMailTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Gets the name of a user stored with the extension.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class UserRefNameTerm
        Inherits StringTerm

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID.</summary>
        ''' <remarks>The ID is extension-specific, set in .
        ''' To get a true column ID, the name must be hashed with the group's ID.
        ''' </remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly ID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The column ID term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly IDTerm As Term

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Load the term value from the stored value or the new value?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Prevents a default instance of the <see cref="UserRefNameTerm"/> class from being
        ''' created.</summary>
        ''' <param name="node">The node.</param>
        '''-------------------------------------------------------------------------------------------------
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' An "id" sub-term takes precedence over the node's own ID.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of UserColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Assign a value for this term.</summary>
        ''' <param name="ctx">  The context.</param>
        ''' <param name="that"> The value of the term.</param>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim dc As EntityContext = DirectCast(ctx, EntityContext)

            ' Evaluate the column ID, get the user column (from the current group) and the extension DAL
            Dim col As UserColumn = dc.LoadUserColumn(Node, ID, IDTerm)
            Dim eDAL As ExtensionDAL = dc.GetDAL(Node, col)
            If eDAL Is Nothing Then Return

            ' Find the user from the value passed in and set it
            Dim userValue As String = that.GetString(ctx)
            ' A whitespace-only name counts as empty and clears the column.
            If String.IsNullOrWhiteSpace(userValue) Then
                eDAL.SetObject(col, Nothing)
                Return
            End If

            ' An unknown name clears the column rather than throwing. The group membership terms
            ' throw on an unknown user name instead.
            Dim usr As User = User.LoadByName(userValue)
            If usr Is Nothing Then
                eDAL.SetObject(col, Nothing)
                Return
            End If

            ' The user's ID is stored, not the name, so GetString reloads by ID and returns the
            ' user's current Name.
            eDAL.SetObject(col, usr.Id)
        End Sub


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the name of the stored user.</summary>
        ''' <param name="Ctx">  The context.</param>
        ''' <returns>The user's name, or <c>Nothing</c> if no user is stored.</returns>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)

            ' Evaluate the column ID, get the user column (from the current group) and the extension DAL
            Dim col As UserColumn = dc.LoadUserColumn(Node, ID, IDTerm)
            Dim eDAL As ExtensionDAL = dc.GetDAL(Node, col)
            If eDAL Is Nothing Then Return Nothing

            ' Get the stored user ID, return NULL if it's not set.
            Dim userIDValue As Object = eDAL.GetObject(col, OldValue)
            If userIDValue Is Nothing Then Return Nothing

            ' Force the ID to an integer and load the user
            Dim userID As Integer = CInt(userIDValue)
            Dim usr As User = User.Load(userID)
            ' A stored ID whose user no longer loads yields Nothing, the same as an unset column.
            If usr Is Nothing Then Return Nothing

            Return usr.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-user-name", 0, 1)
                RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New UserRefNameTerm(node)
            End Function
        End Class
    End Class

End Namespace
