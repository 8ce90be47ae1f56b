Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit

Namespace Processes
    ''' <summary>
    ''' Represents a process stage node.
    ''' </summary>
    <Auditable("AuditProcessNode")>
    Public Class ProcessStage
        Inherits ProcessNode

        ''' <summary>
        ''' Stages accept only decisions as children.
        ''' </summary>
        <Auditable()> _
        Public Overrides ReadOnly Property NodeClass As String
            Get
                ' Must match the literal compared in ProcessNode and in IsValidChild, or stages
                ' stop being recognized.
                Return "ProcessStage"
            End Get
        End Property

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Constructs a new process stage node.
        ''' </summary>
        ''' <param name="name">The node name.</param>
        ''' <param name="desc">The node description.</param>
        Public Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
        End Sub

        ''' <summary>
        ''' Gets the parent key in the process.
        ''' </summary>
        ''' <returns>Returns the parent key. If the node is also a key, it will be the node itself.</returns>
        Public Overrides Function [GetKey]() As ProcessKey
            ' Takes the key of the nearest ancestor. The result is Nothing for a stage with no
            ' parent.
            Return If(Parent Is Nothing, Nothing, Parent.GetKey())
        End Function

        ''' <summary>
        ''' Gets the parent stage in the process.
        ''' </summary>
        ''' <returns>Returns the parent stage. If the node is also a stage, it will be the node itself.</returns>
        Public Overrides Function [GetStage]() As ProcessStage
            ' A stage is its own stage.
            Return Me
        End Function

        ''' <summary>
        ''' Determines if the given process node is a valid child of this node.
        ''' </summary>
        ''' <param name="child">The process node to check.</param>
        ''' <returns>True if the child is a decision, otherwise False.</returns>
        Public Overrides Function IsValidChild(child As ProcessNode) As Boolean
            ' Decisions are the only valid children of a stage.
            Return child.NodeClass.Equals("ProcessDecision")
        End Function

        ''' <summary>
        ''' Lists all decisions filed under this stage.
        ''' </summary>
        ''' <returns>A list of decisions.</returns>
        Public Overridable Function ListDecisions() As IEnumerable(Of ProcessDecision)
            ' Reads persisted decisions through a named query, not the in-memory Children list.
            Return GetQuery("ProcessStage.ListDecisions").SetInt32("id", Me.Id).List(Of ProcessDecision)()
        End Function

        ''' <summary>
        ''' Loads an entity's stage.
        ''' </summary>
        ''' <param name="id">The id of the stage.</param>
        ''' <returns>The stage.</returns>
        Public Shared Shadows Function Load(id As Integer) As ProcessStage
            ' Shadows the base Load so callers get a ProcessStage.
            Return CurrentSession.Load(Of ProcessStage)(id)
        End Function

        ''' <summary>
        ''' Loads an entity's stage by its custom ID.
        ''' </summary>
        ''' <param name="customId">The custom ID of the stage.</param>
        ''' <returns>The stage.</returns>
        Public Shared Shadows Function Load(customId As String) As ProcessStage
            ' Looks up the stage by custom ID rather than by Id.
            Return CustomX.Load(Of ProcessStage)(customId)
        End Function

    End Class
End Namespace
