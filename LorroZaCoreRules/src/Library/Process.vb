' Provides rule terms over the process state of an entity. Decision terms read
' EntityContext.Decision, and IsDecisionTerm compares its custom id with a target. The change
' terms test the key, stage and status change flags of the process on GetTargetEntity(0). The key,
' stage and status terms find the entity through GetEntity(Me.Node) and return the Name or
' CustomId of either the current or the previous value, chosen by the node's old-value flag. When
' the entity or process is missing, the change, key, stage and status terms return Nothing rather
' than False or a string.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Rules.Library

Namespace Library

    Friend NotInheritable Class DecisionNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' With no decision in the context, the null-conditional operator yields Nothing
            ' instead of throwing.
            Return CType(ctx, EntityContext).Decision?.Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-decision-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecisionNameTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Returns the decision's CustomId, whereas DecisionNameTerm returns its Name.
    ''' </summary>
    Friend NotInheritable Class DecisionTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Return CType(ctx, EntityContext).Decision?.CustomId
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-decision", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecisionTerm(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Tests whether the context's decision has a given custom id, taken from a positional sub-term
    ''' or from a fixed id on the node.
    ''' </summary>
    Friend NotInheritable Class IsDecisionTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' The positional sub-term takes precedence, so only one of TargetTerm and TargetID is
            ' set.
            If node.SubTerms.Count > 0 Then
                Me.TargetTerm = node.SubTerms(0)
            Else
                Me.TargetID = node.GetID
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx = CType(ctx, EntityContext)

            ' No decision gives False here, not Nothing, unlike the change terms below, which
            ' return Nothing when their data is missing.
            If etx.Decision Is Nothing Then Return False

            Dim target = Me.TargetID
            If Me.TargetTerm IsNot Nothing Then
                target = Me.TargetTerm.GetString(ctx)
                ' A blank evaluated target gives False before any comparison is made.
                If String.IsNullOrWhiteSpace(target) Then Return False
            End If

            ' Ordinal and case-insensitive, so a decision whose CustomId is "Approve" matches the
            ' target "APPROVE".
            Return String.Equals(etx.Decision.CustomId, target, StringComparison.OrdinalIgnoreCase)
        End Function

        Private ReadOnly TargetID As String
        Private ReadOnly TargetTerm As Term

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' The limit of 1 matches the single positional target sub-term read in the
                ' constructor.
                MyBase.New("is-decision", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsDecisionTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class KeyChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            ' Change terms always look at target entity 0 and do not use the node, which fits
            ' their factories registering no "depth" sub-term.
            Dim entity = CType(ctx, EntityContext).GetTargetEntity(0)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            ' An entity without a process gives Nothing (unknown) rather than False.
            If proc Is Nothing Then Return Nothing

            Return proc.KeyChanged
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-key-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New KeyChangedTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class KeyNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            ' The entity is found through the node, which is why this factory registers a "depth"
            ' sub-term, unlike the change terms that use GetTargetEntity(0).
            Dim entity = CType(ctx, EntityContext).GetEntity(Me.Node)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            ' With the old-value flag the previous key is read, so a term can compare a key before
            ' and after a change.
            Dim key = If(Me.OldValue, proc.PreviousKey, proc.Key)
            If key Is Nothing Then Return Nothing

            ' Returns the key's Name; there is no matching custom-id term for keys among these
            ' terms.
            Return key.Name
        End Function

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-key-name", 0, 1)
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New KeyNameTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ProcessChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity = CType(ctx, EntityContext).GetTargetEntity(0)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            ' True if any of the three flags is set; for example KeyChanged False and StageChanged
            ' True give True without reading StatusChanged, because OrElse short-circuits.
            Return proc.KeyChanged OrElse proc.StageChanged OrElse proc.StatusChanged
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ProcessChangedTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StageChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity = CType(ctx, EntityContext).GetTargetEntity(0)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            Return proc.StageChanged
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-stage-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StageChangedTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StageNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim entity = CType(ctx, EntityContext).GetEntity(Me.Node)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            ' The old-value flag selects PreviousStage over Stage; if the selected stage is null
            ' the term yields Nothing.
            Dim stage = If(Me.OldValue, proc.PreviousStage, proc.Stage)
            If stage Is Nothing Then Return Nothing

            Return stage.Name
        End Function

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-stage-name", 0, 1)
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StageNameTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StageTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim entity = CType(ctx, EntityContext).GetEntity(Me.Node)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            Dim stage = If(Me.OldValue, proc.PreviousStage, proc.Stage)
            If stage Is Nothing Then Return Nothing

            ' Same lookup as StageNameTerm, but returns CustomId instead of Name, which suits
            ' comparisons against fixed ids.
            Return stage.CustomId
        End Function

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Same registration as the stage-name factory: one "depth" sub-term and local
                ' terms only.
                MyBase.New("proc-stage", 0, 1)
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StageTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StatusChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity = CType(ctx, EntityContext).GetTargetEntity(0)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            ' Reports only the status flag; ProcessChangedTerm combines it with the key and stage
            ' flags.
            Return proc.StatusChanged
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-status-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StatusChangedTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StatusNameTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim entity = CType(ctx, EntityContext).GetEntity(Me.Node)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            ' The old-value flag selects PreviousStatus over Status, mirroring the key and stage
            ' terms.
            Dim status = If(Me.OldValue, proc.PreviousStatus, proc.Status)
            If status Is Nothing Then Return Nothing

            Return status.Name
        End Function

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-status-name", 0, 1)
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StatusNameTerm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class StatusTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.OldValue = node.UseOldValue
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim entity = CType(ctx, EntityContext).GetEntity(Me.Node)
            If entity Is Nothing Then Return Nothing

            Dim proc = entity.Process
            If proc Is Nothing Then Return Nothing

            Dim status = If(Me.OldValue, proc.PreviousStatus, proc.Status)
            If status Is Nothing Then Return Nothing

            ' Returns the status CustomId, while StatusNameTerm returns Name for the same status.
            Return status.CustomId
        End Function

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-status", 0, 1)
                Me.RegisterStringTerm("depth")
                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StatusTerm(node)
            End Function

        End Class

    End Class

End Namespace
