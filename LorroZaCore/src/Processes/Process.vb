Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit

Namespace Processes
    ''' <summary>
    ''' Represents a business prospect process.
    ''' </summary>
    <Auditable()> _
    Public Class Process
        Inherits ElementBase(Of Process, Integer)

        ''' <summary>
        ''' Both lists are created here, so a newly constructed process never has null collections.
        ''' The protected setters let persistence replace them.
        ''' </summary>
        Private _entityType As EntityType
        Private _nodes As New ProcessNodeList(Me)
        Private _status As New ProcessStatusSet(Me)
        ''' <summary>
        ''' Gets or sets the entity's active state.
        ''' </summary>
        <Auditable()> _
        Public Overridable Property IsActive As Boolean
        ''' <summary>
        ''' Gets or sets the entity type.
        ''' </summary>
        <Auditable("entityTypeId")> _
        Public Overridable Property EntityType As EntityType
            Get
                Return _entityType
            End Get
            Protected Set(value As EntityType)
                _entityType = value
            End Set
        End Property
        ''' <summary>
        ''' Gets the child nodes.
        ''' </summary>
        Public Overridable Property Children As ProcessNodeList
            Get
                Return _nodes
            End Get
            Protected Set(value As ProcessNodeList)
                _nodes = value
            End Set
        End Property
        ''' <summary>
        ''' Gets the list of available statuses
        ''' </summary>
        Public Overridable Property Status() As ProcessStatusSet
            Get
                Return _status
            End Get
            Protected Set(value As ProcessStatusSet)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' Constructs an empty process entity.
        ''' </summary>
        Protected Sub New()
            ' Persistable constructor.
        End Sub

        ''' <summary>
        ''' Constructs a new process entity.
        ''' </summary>
        ''' <param name="entType">The entity type.</param>
        ''' <param name="name">The entity name.</param>
        ''' <param name="desc">The entity description.</param>
        Public Sub New(entType As EntityType, name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
            Me.EntityType = entType
            ' New processes start active.
            Me.IsActive = True
        End Sub

        ''' <summary>
        ''' Determines the number of entities using this process.
        ''' </summary>
        ''' <returns>The number of entities.</returns>
        Public Overridable Function EntityCount() As Long
            ' Counts are taken from the database through a named query. Unsaved changes are not
            ' reflected.
            Return GetQuery("Process.EntityCount").SetInt32("id", Me.Id).Count()
        End Function

        ''' <summary>
        ''' Determines if this process has children.
        ''' </summary>
        ''' <returns>True if the process has children, otherwise False.</returns>
        Public Overridable Function HasChildren() As Boolean
            Return GetQuery("Process.HasChildren").SetInt32("id", Me.Id).Exists()
        End Function

        ''' <summary>
        ''' Determines if the given process node is a valid child of this process.
        ''' </summary>
        ''' <param name="child">The process node to check.</param>
        ''' <returns>True if the child is a key, otherwise False.</returns>
        Public Overridable Function IsValidChild(child As ProcessNode) As Boolean
            ' Only nodes whose NodeClass is exactly "ProcessKey" may sit directly under a process.
            Return child.NodeClass.Equals("ProcessKey")
        End Function

        ''' <summary>
        ''' Determines the total number of nodes for this process.
        ''' </summary>
        ''' <returns>The number of nodes.</returns>
        Public Overridable Function NodeCount() As Long
            Return GetQuery("Process.NodeCount").SetInt32("id", Me.Id).Count()
        End Function

        ''' <summary>
        ''' Removes all processes for the specified entity type.
        ''' </summary>
        ''' <param name="entType">The entity type.</param>
        Public Shared Sub DeleteByEntityType(entType As EntityType)
            ' A Nothing entity type does nothing.
            If entType IsNot Nothing Then
                For Each proc As Process In List(entType.Id)
                    ' Each process goes through its own Delete rather than a bulk removal.
                    proc.Delete()
                Next proc
            End If
        End Sub

        ''' <summary>
        ''' Determines if any process exists for the specified entity type.
        ''' </summary>
        ''' <param name="entType">The entity type.</param>
        Public Shared Function Exists(entType As EntityType) As Boolean
            ' entType must not be Nothing.
            Return GetQuery("Process.Exists").SetInt32("id", entType.Id).Exists()
        End Function

        ''' <summary>
        ''' Lists all child processes for the specified entity type.
        ''' </summary>
        ''' <param name="entTypeID">The id of the entity type.</param>
        ''' <returns>A list of processes.</returns>
        Public Shared Function List(entTypeID As Integer) As IList(Of Process)
            Return GetQuery("Process.List").SetInt32("id", entTypeID).List(Of Process)()
        End Function

        ''' <summary>
        ''' Lists all active processes for the specified entity type.
        ''' </summary>
        ''' <param name="entTypeID">The id of the entity type.</param>
        ''' <returns>A list of active processes.</returns>
        Public Shared Function ListActive(entTypeID As Integer) As IList(Of Process)
            Return GetQuery("Process.ListActive").SetInt32("id", entTypeID).List(Of Process)()
        End Function


        ''' <summary>
        ''' Lists all keys in this process.
        ''' </summary>
        ''' <returns>The list of keys.</returns>
        Public Overridable Function ListKeys() As IEnumerable(Of ProcessKey)
            ' Reads persisted keys through a named query, not the in-memory Children list.
            Return GetQuery("Process.ListKeys").SetInt32("id", Me.Id).List(Of ProcessKey)()
        End Function
    End Class
End Namespace
