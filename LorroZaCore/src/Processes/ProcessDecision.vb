' Describes one choice offered at a process stage: the stage and status an entity moves to when it
' is taken, an optional expression that must hold for it to be offered, a hidden flag, and the
' tags it adds and removes. It is a leaf of the process tree and takes its key and stage from its
' parent node. Shared members run named queries that find, clear, remove or rename references to
' expressions and tags across all decisions.
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Tags
Imports LorroZa.Core.Expressions

Namespace Processes

    ''' <summary>
    ''' Represents the various decisions that can be made at each point in the
    ''' process
    ''' </summary>
    <Auditable("AuditProcessNode")>
    Public Class ProcessDecision
        Inherits ProcessNode

#Region "Fields"

        ''' <summary>
        ''' Both tag sets are created on first read, so TagsAdded and TagsRemoved never return
        ''' Nothing.
        ''' </summary>
        Private _tagsAdded As TagSet
        Private _tagsRemoved As TagSet

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub
        Public Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
        End Sub

#End Region

#Region "Properties"

        <Auditable()>
        Public Overrides ReadOnly Property NodeClass() As String
            Get
                Return "ProcessDecision"
            End Get
        End Property

        ''' <summary>
        ''' Nothing here leaves the entity's stage unchanged when the decision is executed.
        ''' </summary>
        <Auditable("StageId")>
        Public Overridable Property StageOnExecute As ProcessStage

        ''' <summary>
        ''' Nothing here leaves the entity's status unchanged when the decision is executed.
        ''' </summary>
        <Auditable("StatusId")>
        Public Overridable Property StatusOnExecute As ProcessStatus

        ''' <summary>
        ''' When set, the decision is offered only while the expression evaluates true for the
        ''' entity.
        ''' </summary>
        <Auditable("ExpressionID")>
        Public Overridable Property Expression As Expressions.NamedExpression

        ''' <summary>
        ''' Hidden decisions are offered only to administrators.
        ''' </summary>
        <Auditable()>
        Public Overridable Property IsHidden As Boolean

        Public Overridable Property TagsAdded() As TagSet
            Get
                If _tagsAdded Is Nothing Then
                    _tagsAdded = New TagSet()
                End If
                Return _tagsAdded
            End Get
            Protected Set(ByVal value As TagSet)
                _tagsAdded = value
            End Set
        End Property

        Public Overridable Property TagsRemoved() As TagSet
            Get
                If _tagsRemoved Is Nothing Then
                    _tagsRemoved = New TagSet()
                End If
                Return _tagsRemoved
            End Get
            Protected Set(ByVal value As TagSet)
                _tagsRemoved = value
            End Set
        End Property

        ''' <summary>
        ''' Text form of the tag set, built with TagSet.Format and read back with TagSet.Parse;
        ''' setting it replaces the whole set.
        ''' </summary>
        <Auditable("tagsAdded")>
        Protected Overridable Property TagsAddedCSV() As String
            Get
                Return TagSet.Format(TagsAdded)
            End Get
            Set(ByVal value As String)
                TagsAdded = TagSet.Parse(value)
            End Set
        End Property

        <Auditable("tagsRemoved")>
        Protected Overridable Property TagsRemovedCSV() As String
            Get
                Return TagSet.Format(TagsRemoved)
            End Get
            Set(ByVal value As String)
                TagsRemoved = TagSet.Parse(value)
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Returns Nothing when the decision is not attached to a parent node.
        ''' </summary>
        Public Overrides Function GetKey() As ProcessKey
            If Parent IsNot Nothing Then
                Return Parent.GetKey()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetStage() As ProcessStage
            If Parent IsNot Nothing Then
                Return Parent.GetStage()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Decisions never accept child nodes.
        ''' </summary>
        Public Overrides Function IsValidChild(child As ProcessNode) As Boolean
            Return False
        End Function

        Public Shared Sub ClearExpressionReferences(expID As Guid)
            GetQuery("ProcessDecision.ClearExpressionReferences") _
                .SetGuid("exp", expID).Execute()
        End Sub

        ''' <summary>
        ''' True only when the named query returns exactly 1; any other result, including 0, gives
        ''' False.
        ''' </summary>
        Public Shared Function IsExpressionReferenced(expID As Guid) As Boolean
            Return GetQuery("ProcessDecision.IsExpressionReferenced") _
                .SetGuid("exp", expID).Result(Of Integer)() = 1
        End Function

        ''' <summary>
        ''' Uses the same rule: True only for a result of exactly 1.
        ''' </summary>
        Public Shared Function IsTagReferenced(tag As String) As Boolean
            Return GetQuery("ProcessDecision.IsTagReferenced") _
                .SetAnsiString("tag", tag).Result(Of Integer)() = 1
        End Function

        ''' <summary>
        ''' Loads through the current session by numeric id.
        ''' </summary>
        Public Shared Shadows Function Load(id As Int32) As ProcessDecision
            Return Sydatra.Data.CurrentSession.Load(Of ProcessDecision)(id)
        End Function

        Public Shared Shadows Function Load(customId As String) As ProcessDecision
            Return CustomX.Load(Of ProcessDecision)(customId)
        End Function

        ''' <summary>
        ''' Runs two queries, one per tag list, so the tag disappears from both the added and the
        ''' removed sets.
        ''' </summary>
        Public Shared Sub RemoveTag(tag As String)
            GetQuery("ProcessDecision.RemovedTagsAdded").SetAnsiString("tag", tag).Execute()
            GetQuery("ProcessDecision.RemoveTagsRemoved").SetAnsiString("tag", tag).Execute()
        End Sub

        ''' <summary>
        ''' Renames the tag in both lists the same way; each query takes the old and new tag as ANSI
        ''' strings.
        ''' </summary>
        Public Shared Sub RenameTag(oldTag As String, newTag As String)
            GetQuery("ProcessDecision.RenameTagsAdded").SetAnsiString("old", oldTag).SetAnsiString("new", newTag).Execute()
            GetQuery("ProcessDecision.RenameTagsRemoved").SetAnsiString("old", oldTag).SetAnsiString("new", newTag).Execute()
        End Sub

#End Region

    End Class

End Namespace
