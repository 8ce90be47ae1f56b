' Puts the current entity into a process stage and status, or moves it within its existing process
' when "force" is set. For stage and status separately, the constructor decides whether the value
' comes from a fixed attribute checked at parse time or from the next positional sub-term
' evaluated at run time. Execute loads the entity; SetProcess then resolves both values through
' GetStage and GetStatus and applies them.
Imports Sydatra
Imports Sydatra.Data.Entities
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Processes

Namespace Actions
    ''' <summary>Assigns a process to the current entity.</summary>
    Friend NotInheritable Class SetProcess
        Inherits ActionBase

#Region " Public Methods "

#Region " Term "

        ''' <summary>Defines a <see cref="Action"/> factory for the <see cref="SetProcess"/>.</summary>
        Friend NotInheritable Class Factory
            Inherits ActionFactory
            ''' <summary>Creates a new instance of the term.</summary>
            Friend Sub New()
                ' Registered under two keywords, set-process and assign-process, which share this
                ' factory and class.
                MyBase.New({"set-process", "assign-process"}, 0, 2, 0, 0)
            End Sub
            ''' <summary>Creates a new <see cref="SetProcess"/> for the matching node.</summary>
            ''' <param name="node">The matching node, the term will be initialized to this node.</param>
            ''' <returns>The new <see cref="SetProcess"/></returns>
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New SetProcess(node)
            End Function
        End Class

#End Region

        Private ReadOnly Force As Boolean
        Private ReadOnly StageID As String
        Private ReadOnly StageTerm As Term
        Private ReadOnly StatusID As String
        Private ReadOnly StatusTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Force = node.GetBoolean("force", False)
            With node.SubTerms
                Dim i As Integer = 0
                ' Sub-terms are consumed in order. Stage takes index 0 unless a "stage" attribute
                ' exists, and status takes the next free index unless a "status" attribute exists.
                ' Example: two sub-terms give stage=0 and status=1, while a "stage" attribute with
                ' one sub-term gives status=0. When neither an attribute nor a sub-term is left,
                ' the attribute branch still runs and the existence check follows.
                If node.Contains("stage") OrElse .Count <= i Then
                    Me.StageID = node.GetString("stage")
                    ' Fixed stage ids are checked here against ProcessNode, while GetStage loads
                    ' them at run time as ProcessStage.
                    If Not ElementWithCustomId(Of ProcessNode, Integer).Exists(Me.StageID) Then Throw New Sydatra.Rules.RuleException(node, "Stage not found: {0}", Me.StageID)
                Else
                    Me.StageTerm = .Item(i)
                    i += 1
                End If
                If node.Contains("status") OrElse .Count <= i Then
                    Me.StatusID = node.GetString("status")
                    If Not ElementWithCustomId(Of ProcessStatus, Integer).Exists(Me.StatusID) Then Throw New Sydatra.Rules.RuleException(node, "Status not found: {0}", Me.StatusID)
                Else
                    Me.StatusTerm = .Item(i)
                    i += 1
                End If
            End With
        End Sub

#End Region

#Region " Protected Methods "

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim ent As EntityBase = CType(ctx, EntityContext).GetEntity(Me.Node, False)
            ' A missing current entity is not an error; the action simply does nothing.
            If ent IsNot Nothing Then Me.SetProcess(ctx, ent)
            Return Control.Ok
        End Function

#End Region

#Region " Private Methods "

        Private Sub SetProcess(ByVal ctx As Sydatra.Rules.Context, ByVal ent As EntityBase)
            Dim Stage As ProcessStage = Me.GetStage(ctx)
            ' A blank stage or status id makes the whole action a no-op rather than a partial
            ' update.
            If Stage Is Nothing Then Return
            Dim Status As ProcessStatus = Me.GetStatus(ctx)
            If Status Is Nothing Then Return
            If Status.Process.Id <> CType(Stage, ProcessNode).Process.Id Then Throw New Sydatra.Rules.RuleException(Me.Node, "Stage and status must be from the same process.")
            ' An entity without a process gets one assigned. An entity that already has a process
            ' changes only with force, and then both stage and status must belong to that process;
            ' without force it is left as it is.
            If ent.Process Is Nothing Then
                ent.AssignProcess(Stage, Status)
            ElseIf Me.Force Then
                If CType(Stage, ProcessNode).Process.Id <> ent.Process.Process.Id Then Throw New Sydatra.Rules.RuleException(Me.Node, "Stage must be within the currently assigned process.")
                If Status.Process.Id <> ent.Process.Process.Id Then Throw New Sydatra.Rules.RuleException(Me.Node, "Status must be within the currently assigned process.")
                ent.Process.SetProcess(Stage, Status)
            End If
        End Sub

        Private Function GetStage(ByVal ctx As Sydatra.Rules.Context) As ProcessStage
            Dim Id As String = Me.StageID
            ' A stage term, when present, replaces the fixed id and is evaluated on every run. A
            ' blank result returns Nothing, and an unknown id raises a rule error.
            If Me.StageTerm IsNot Nothing Then Id = Me.StageTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(Id) Then Return Nothing
            Dim value As ProcessStage = ProcessStage.Load(Id)
            If value Is Nothing Then Throw New Sydatra.Rules.RuleException(Me.Node, "Process Stage not found: {0}", Id)
            Return value
        End Function

        Private Function GetStatus(ByVal ctx As Sydatra.Rules.Context) As ProcessStatus
            Dim Id As String = Me.StatusID
            If Me.StatusTerm IsNot Nothing Then Id = Me.StatusTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(Id) Then Return Nothing
            Dim value As ProcessStatus = ElementWithCustomId(Of ProcessStatus, Integer).Load(Id)
            If value Is Nothing Then Throw New Sydatra.Rules.RuleException(Me.Node, "Process Status not found: {0}", Id)
            Return value
        End Function

#End Region

    End Class

End Namespace
