Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    '    [term(ent-active depth)]
    '       : returns true if the entity is active for the term ent-active,
    '       : where 'depth' modifies the entity that is queried. By default
    '       : depth is set to local. But parent, parent-parent, parent-parent-parent etc
    '       : can be used to query different related entities.
    '    [/term]
    '
    Friend NotInheritable Class EntityActiveTerm
        Inherits BooleanTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-active", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityActiveTerm(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetBooleanValue(ByVal ctx As Sydatra.Rules.Context) As Boolean?
            ' The implicit conversion throws InvalidCastException when the rule runs in a context
            ' that is not an EntityContext.
            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = etx.GetEntity(Node)
            ' A missing entity yields Nothing (unknown) rather than False, so rules can tell a
            ' missing entity from an inactive one.
            If ent Is Nothing Then Return Nothing

            Return ent.Status = EntityStatus.Active
        End Function

    End Class

    '   [term(ent-desc depth)]
    '       : Assigns or returns the description of the current entity in context. If Depth is set to 'parent'
    '       : then the description of the parent is used. If parent-parent, then the description of the parent's
    '       : parent is used, etc.
    '   [/term]
    '
    Friend NotInheritable Class EntityDescTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-desc", New String() {"parent-desc"}, 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityDescTerm(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Sydatra.Rules.Context, ByVal that As Term)
            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)
            If ent Is Nothing Then Return
            ' Any value is written through, including Nothing or blank, unlike ent-name, which
            ' ignores blank names.
            ent.Description = that.GetString(ctx)
        End Sub

        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)
            If ent Is Nothing Then Return Nothing

            Return ent.Description
        End Function


        Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
            ' A keyword starting with "parent-", such as the alias "parent-desc", always takes
            ' GetTargetEntity(1) and ignores the depth term. "ent-desc" resolves the entity
            ' through the node and its depth.
            If Keyword.StartsWith("parent-") Then
                Return etx.GetTargetEntity(1)
            Else
                Return etx.GetEntity(Node)
            End If
        End Function

    End Class

    '   [term(ent-id depth)]
    '       : Returns the id of the entity in context.  The id can be depended on to identify 
    '       : the entity from now on.
    '   [/term]
    '

    Friend NotInheritable Class EntityIDTerm
        Inherits IntegerTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-id", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityIDTerm(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ByVal ctx As Sydatra.Rules.Context) As Integer?

            Dim etx As EntityContext = ctx
            ' This term has no "parent-" alias, so the entity always comes from the node and its
            ' depth term.
            Dim ent As EntityBase = etx.GetEntity(Node)
            If ent Is Nothing Then Return Nothing

            Return ent.Id
        End Function

    End Class

    '   [term(ent-name depth)] 
    '       : Assigns or returns the name of the entity in context. If depth is set to 'local'
    '       : the entity in context is returned.  If depth is set to 'parent', then the parent
    '       : entity is available.  If parent-parent is used, then the parent's parent is 
    '       : available.
    '   [/term]
    '
    Friend NotInheritable Class EntityNameTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-name", New String() {"parent-name"}, 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityNameTerm(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' The flag is read once at construction and stays fixed for every evaluation of this
            ' term.
            Me.OldValue = NodeExtensions.UseOldValue(node)
        End Sub

        Private ReadOnly OldValue As Boolean

        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            If OldValue Then MyBase.AssignTo(ctx, that)

            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)
            If ent Is Nothing Then Return

            Dim name As String = that.GetString(ctx)
            ' Blank or whitespace-only names are ignored and the current name stays, so this term
            ' never clears an entity's name.
            If String.IsNullOrWhiteSpace(name) Then Return

            ent.Name = name
        End Sub

        Protected Overrides Function GetStringValue(ctx As Sydatra.Rules.Context) As String
            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)

            If ent Is Nothing Then Return Nothing

            If OldValue Then
                ' Falls back to the current name only when PreviousName is Nothing. For example,
                ' PreviousName "A" with Name "B" returns "A", and PreviousName Nothing returns
                ' "B". An empty PreviousName is returned as it is.
                Return If(ent.PreviousName, ent.Name)
            Else
                Return ent.Name
            End If

        End Function


        Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
            If Keyword.StartsWith("parent-") Then
                Return etx.GetTargetEntity(1)
            Else
                Return etx.GetEntity(Node)
            End If
        End Function

    End Class

    '   [term(ent-type-name depth)]
    '       : Returns the type name of the current entity. Depth can be used
    '       : to modify the query such that the type of the parent or parent-parent
    '       : is returned.
    '   [/term]
    Friend NotInheritable Class EntityTypeName
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-type-name", New String() {"parent-type-name"}, 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityTypeName(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Sydatra.Rules.Context) As String

            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)
            If ent Is Nothing Then Return Nothing

            ' Returns the type's Name. ent-type returns CustomId instead, which is the value
            ' is-ent-type compares.
            Return ent.Type.Name
        End Function


        Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
            If Keyword.StartsWith("parent-") Then
                Return etx.GetTargetEntity(1)
            Else
                Return etx.GetEntity(Node)
            End If
        End Function

    End Class

    '   [term(ent-type depth)]
    '       : Returns the type of the current entity. Depth can be used
    '       : to modify the query such that the type of the parent or parent-parent
    '       : is returned.
    '   [/term]
    Friend NotInheritable Class EntityTypeTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-type", New String() {"parent-type"}, 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityTypeTerm(node)
            End Function

        End Class

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Sydatra.Rules.Context) As String

            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = GetEntity(etx)
            If ent Is Nothing Then Return Nothing

            Return ent.Type.CustomId
        End Function


        Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
            If Keyword.StartsWith("parent-") Then
                Return etx.GetTargetEntity(1)
            Else
                Return etx.GetEntity(Node)
            End If
        End Function

    End Class


    ''' <summary>
    ''' is-ent-type is true when the entity type's CustomId matches the target id. The target comes
    ''' from an "id" term evaluated on each call, or else from the node's own id, fixed at
    ''' construction.
    ''' </summary>
    Friend NotInheritable Class IsEntTypeTerm
        Inherits BooleanTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-ent-type", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New IsEntTypeTerm(node)
            End Function

        End Class


        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            TargetTerm = node.GetTerm("id", False)
            ' TargetID is set only when there is no id term. Otherwise it stays Nothing and the id
            ' term supplies the target on every call.
            If TargetTerm Is Nothing Then TargetID = node.GetID()
        End Sub


        Private ReadOnly TargetID As String
        Private ReadOnly TargetTerm As Term


        Protected Overrides Function GetBooleanValue(ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim ent As EntityBase = etx.GetEntity(Node)
            If ent Is Nothing Then Return Nothing

            Dim target As String = Me.TargetID
            If TargetTerm IsNot Nothing Then
                target = TargetTerm.GetString(ctx)
                ' An id term that evaluates to blank gives False, not Nothing. Only a missing
                ' entity yields Nothing.
                If String.IsNullOrWhiteSpace(target) Then Return False
            End If
            ' The comparison is ordinal and ignores case, so "Lead" matches "LEAD".
            Return String.Equals(ent.Type.CustomId, target, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class


End Namespace
