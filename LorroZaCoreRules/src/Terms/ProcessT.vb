' Rule terms that read the process state of the entity a rule is evaluating. Boolean terms report
' whether the process key, stage or status changed, singly or combined. String terms return the
' name or custom ID of the key, stage or status. Each term casts the context to EntityContext,
' gets the entity for its node, then reads the entity's Process. A missing entity or process
' returns Nothing instead of raising an error. The string terms choose between the current and
' previous value with an old/new flag that is read once when the term is built.
Imports System
Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals


Namespace Terms

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Determines if the entity's process key has changed.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class KeyChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Public Overrides Function GetBoolean(Ctx As Context) As Boolean?
            ' DirectCast throws InvalidCastException outside an EntityContext; only a missing
            ' entity or process is turned into Nothing.
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' The change-flag terms pass False to GetEntity, while the name and ID terms pass
            ' True.
            Dim entity = dc.GetEntity(Node, False)
            ' Nothing here is a null Boolean?, distinct from False, so rules can tell "no entity"
            ' from "key unchanged".
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            ' An entity without a process also gives Nothing, so the flag is True or False only
            ' when a process exists.
            If p Is Nothing Then Return Nothing

            Return p.KeyChanged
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


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Process key name term.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class KeyNameTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Get the value from the old or new stage?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Read once at construction, so the old/new choice is fixed for the life of this term
            ' and is not re-read on each evaluation.
            OldValue = node.UseOldValue()
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' Passes True to GetEntity, unlike the change-flag terms above, which pass False.
            Dim entity = dc.GetEntity(Node, True)
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Dim key As ProcessKey
            ' OldValue selects PreviousKey; if the selected key is Nothing the result is Nothing,
            ' with no fallback to the other key.
            If OldValue Then key = p.PreviousKey Else key = p.Key
            If key Is Nothing Then Return Nothing

            ' Returns the key's Name; this file has no custom-ID counterpart for the key, unlike
            ' stage and status.
            Return key.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-key-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New KeyNameTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Determines if the entity's stage, status or key has changed since the last call to
    ''' Save() on a process type object.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class ProcessChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Public Overrides Function GetBoolean(Ctx As Context) As Boolean?
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, False)
            ' Same entity and process guards as the single-flag terms, so this also returns
            ' Nothing rather than False when either is missing.
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            ' True if any of the three flags is set. OrElse stops at the first True, so a key
            ' change with the stage and status unchanged gives True without reading StageChanged
            ' or StatusChanged.
            Return p.KeyChanged OrElse p.StageChanged OrElse p.StatusChanged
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


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Determines if the entity's stage has changed.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StageChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Public Overrides Function GetBoolean(Ctx As Context) As Boolean?
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, False)
            ' Nothing for a missing entity, as in the other change-flag terms; False means an
            ' entity with a process whose stage is unchanged.
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Return p.StageChanged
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


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Process stage name term.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StageNameTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Get the value from the old or new stage?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            OldValue = node.UseOldValue()
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            ' The same entity lookup as the other name terms; the stage is read only after both
            ' the entity and its process are confirmed.
            Dim entity = dc.GetEntity(Node, True)
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Dim stage As ProcessStage
            ' Example: for an entity that moved from stage Draft to Review, the old setting gives
            ' "Draft" and the default gives "Review".
            If OldValue Then stage = p.PreviousStage Else stage = p.Stage
            ' A missing selected stage yields Nothing, with no fallback to the other stage.
            If stage Is Nothing Then Return Nothing

            ' Returns the display Name; StageTerm reads the same stage but returns CustomId, which
            ' suits comparisons against fixed identifiers.
            Return stage.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-stage-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StageNameTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Process stage term.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StageTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Get the value from the old or new stage?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            OldValue = node.UseOldValue()
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, True)
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Dim stage As ProcessStage
            ' The same old/new selection as StageNameTerm, so both terms describe the same stage
            ' for a given node setting.
            If OldValue Then stage = p.PreviousStage Else stage = p.Stage
            If stage Is Nothing Then Return Nothing

            ' CustomId rather than Name; apart from this line the term matches StageNameTerm.
            Return stage.CustomId
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-stage", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StageTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Determines if the entity's status has changed.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StatusChangedTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Public Overrides Function GetBoolean(Ctx As Context) As Boolean?
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, False)
            ' Same Nothing-versus-False distinction as the other change flags: Nothing means no
            ' entity or no process, not "unchanged".
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            ' Reads only the status flag; ProcessChangedTerm combines this flag with the key and
            ' stage flags.
            Return p.StatusChanged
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


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Process status name term.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StatusNameTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Get the value from the old or new status?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            OldValue = node.UseOldValue()
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, True)
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Dim status = p.Status
            If OldValue Then status = p.PreviousStatus Else status = p.Status
            ' A missing selected status yields Nothing; there is no fallback from the previous
            ' status to the current one.
            If status Is Nothing Then Return Nothing

            ' Returns the status Name; StatusTerm returns CustomId for the same selected status.
            Return status.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-status-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StatusNameTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Process status term.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class StatusTerm
        Inherits StringTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Get the value from the old or new status?</summary>
        ''' <remarks>Optionally set in the rule as use="old" or use="new", the default is
        '''          <c>false</c> . This can also be set on a higher node, such as the
        '''          *rule-action or *rule-condition node.</remarks>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)
            OldValue = node.UseOldValue()
        End Sub


        Public Overrides Function GetString(Ctx As Context) As String
            Dim dc As EntityContext = DirectCast(Ctx, EntityContext)
            Dim entity = dc.GetEntity(Node, True)
            If entity Is Nothing Then Return Nothing

            Dim p = entity.Process
            If p Is Nothing Then Return Nothing

            Dim status As ProcessStatus
            ' OldValue selects PreviousStatus, matching the selection in StatusNameTerm, so the
            ' name and ID terms agree for the same node setting.
            If OldValue Then status = p.PreviousStatus Else status = p.Status
            If status Is Nothing Then Return Nothing

            ' CustomId rather than Name; as with stages, this is the form to compare against fixed
            ' identifiers in rules.
            Return status.CustomId
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-status", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StatusTerm(node)
            End Function
        End Class
    End Class

End Namespace
