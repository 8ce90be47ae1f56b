' Defines the top node of a process tree, which is its own key, has no stage and accepts only
' stage nodes as children; its stages are listed through a named query. Each key keeps a map of
' explorer folders marked hidden for it. ProcessKeyFolder links one key to one folder, and
' ProcessKeyFolderMap holds these links indexed by folder Id so each folder appears at most once.
Imports System.Collections.Generic
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Explorer

Namespace Processes

    ''' <summary>
    ''' Identifies a unique process state
    ''' </summary>
    <Auditable("AuditProcessNode")>
    Public Class ProcessKey
        Inherits ProcessNode

#Region "Properties"

        ''' <summary>
        ''' Created with the key as its parent, so links added to it point back to this key.
        ''' </summary>
        Private _hiddenFolders As New ProcessKeyFolderMap(Me)
        Public Overridable Property HiddenFolders() As ProcessKeyFolderMap
            Get
                Return _hiddenFolders
            End Get
            Protected Friend Set(ByVal value As ProcessKeyFolderMap)
                _hiddenFolders = value
            End Set
        End Property

        <Auditable()> _
        Public Overrides ReadOnly Property NodeClass() As String
            Get
                Return "ProcessKey"
            End Get
        End Property

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub
        Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
            MyBase.New(name, desc)
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Function GetKey() As ProcessKey
            Return Me
        End Function

        ''' <summary>
        ''' A key sits above stages, so it has no stage of its own.
        ''' </summary>
        Public Overrides Function GetStage() As Processes.ProcessStage
            Return Nothing
        End Function

        Public Overrides Function IsValidChild(child As ProcessNode) As Boolean
            ' Compares the child's NodeClass text, so only nodes reporting "ProcessStage" are
            ' accepted.
            Return child.NodeClass.Equals("ProcessStage")
        End Function

        Public Overridable Function ListStages() As IEnumerable(Of ProcessStage)
            ' Runs a named query filtered by this key's Id.
            Return GetQuery("ProcessKey.ListStages") _
                .SetInt32("id", Id) _
                .List(Of ProcessStage)()
        End Function

        Public Shared Shadows Function Load(id As Int32) As ProcessKey
            Return Sydatra.Data.CurrentSession.Load(Of ProcessKey)(id)
        End Function

        Public Shared Shadows Function Load(customId As String) As ProcessKey
            Return CustomX.Load(Of ProcessKey)(customId)
        End Function

#End Region

    End Class

    Public Class ProcessKeyFolder
        Inherits MapCollectionItem(Of ProcessKeyFolder, ProcessKey, ExplorerFolder)

#Region "Properties"

        Public Overridable Property Key() As ProcessKey
            Get
                Return Parent
            End Get
            Protected Set(value As ProcessKey)
                Me.Parent = value
            End Set
        End Property

        Public Overridable Property Folder() As ExplorerFolder
            Get
                Return Child
            End Get
            Protected Set(value As ExplorerFolder)
                Me.Child = value
            End Set
        End Property

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub
        Friend Sub New(key As ProcessKey, folder As ExplorerFolder)
            MyBase.New(key, folder)
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Sub Delete()
            ' Removes the link through the parent key's map first; the base delete runs only when
            ' the map reports the folder was not there.
            If Not Me.Parent.HiddenFolders.Remove(Me.Child) Then MyBase.Delete()
        End Sub

#End Region

    End Class

    Public Class ProcessKeyFolderMap
        Inherits MapCollection(Of ProcessKeyFolder, ProcessKey, ExplorerFolder)

#Region "Constructors"

        Protected Sub New()
        End Sub
        Friend Sub New(parent As ProcessKey)
            MyBase.New(parent)
        End Sub

#End Region

#Region "Public Methods"

        Public Overloads Sub Add(folderID As Integer)
            ' An id with no matching folder is silently ignored.
            Dim folder As ExplorerFolder = ExplorerFolder.Load(folderID)
            If folder IsNot Nothing Then Add(folder)
        End Sub

        Public Overloads Function Add(item As ExplorerFolder) As ProcessKeyFolder
            Dim result As ProcessKeyFolder = Nothing

            ' Items are keyed by folder Id; adding a folder already present returns its existing
            ' link instead of creating a second one.
            If Not Items.TryGetValue(item.Id, result) Then
                result = New ProcessKeyFolder(Parent, item)
                Items(item.Id) = result
            End If

            Return result
        End Function

#End Region

    End Class

End Namespace
