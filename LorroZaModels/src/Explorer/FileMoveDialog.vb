' Holds the state for moving a set of files from one folder to another for one entity: the entity
' id, the source and destination folder ids, and the file ids. The full constructor works out the
' folder path from the root to the source folder and the tree nodes to preload. GetClientInitData
' hands both to the client along with the ids. Save loads each listed file and moves it, so
' DestinationFolderId must be set before Save is called.
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Extensions
Imports LorroZa.Services.Personalization

Namespace Explorer
    Public Class FileMoveDialog


#Region "Constructor"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Populate runs last because it reads EntityId and SourceFolderId, which are set just
        ''' above.
        ''' </summary>
        Public Sub New(entityId As Integer, sourceFolderId As Integer, files As List(Of Integer))

            Me.EntityId = entityId
            Me.SourceFolderId = sourceFolderId
            Me.Files = files

            Populate()

        End Sub

#End Region

#Region "Properties"

        Public Property EntityId As Integer

        Public Property SourceFolderId As Integer

        Public Property DestinationFolderId As Integer


        Private _Files As List(Of Integer) = New List(Of Integer)

        Public Property Files As List(Of Integer)
            Get
                Return Me._Files
            End Get
            Set(value As List(Of Integer))
                Me._Files = value
            End Set
        End Property


        ''' <summary>
        ''' Each access calls Load again rather than keeping a field, and the two folder properties
        ''' below work the same way.
        ''' </summary>
        Public ReadOnly Property Entity As EntityBase
            Get
                Return EntityBase.Load(Me.EntityId)
            End Get
        End Property

        Public ReadOnly Property SourceFolder As ExplorerFolder
            Get
                Return ExplorerFolder.Load(Me.SourceFolderId)
            End Get
        End Property

        Public ReadOnly Property DestinationFolder As ExplorerFolder
            Get
                Return ExplorerFolder.Load(Me.DestinationFolderId)
            End Get
        End Property


        Private Property PreloadNodes As New List(Of ExplorerTreeNode)

        Private Property ExpandPath As New List(Of Integer)

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' The folderId key carries the source folder id.
        ''' </summary>
        Public Function GetClientInitData() As Dictionary(Of String, Object)

            Return New Dictionary(Of String, Object) From {
                {"entityId", Me.EntityId},
                {"folderId", Me.SourceFolderId},
                {"preloadNodes", Me.PreloadNodes},
                {"expandPath", Me.ExpandPath}
            }

        End Function

        Public Sub Save()

            For Each fileId As Integer In Files

                ' DestinationFolder is loaded again on every iteration because the property calls
                ' Load each time it is read.
                Dim fileToMove As File = File.Load(fileId)

                fileToMove.MoveTo(Me.DestinationFolder)

            Next

        End Sub

#End Region

#Region "Private Methods"

        Private Sub Populate()

            ' ExpandPath must be built first, because GetNodesToPreload expands only nodes whose
            ' ids are on it. With AncestorDisplayMode.Current there is a single top node, for this
            ' entity alone.
            Me.ExpandPath = ExplorerHelper.GetExpandPath(ExplorerHelper.DisplayType.Any, Me.SourceFolderId)
            Me.PreloadNodes = ExplorerHelper.GetNodesToPreload(ExplorerHelper.DisplayType.Any, Me.Entity.ID, AncestorDisplayMode.Current, Me.ExpandPath)

        End Sub

#End Region

    End Class


End Namespace
