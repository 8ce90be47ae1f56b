' Represents an audited folder in an entity type's explorer tree. Each folder keeps a parent link
' and owns an ExplorerFolderCollection of children, which the IsTab flag splits into plain folders
' and tabs. Changes to the tree go through the parent's collection: MoveTo and Delete hand the
' work to Parent.Children. SetParent and SetEntityType are the Protected Friend hooks that attach
' a folder and give it an entity type. Most lookups, such as custom ID uniqueness, file counts,
' virtual path, ancestry and document cleanup, run named queries through GetQuery rather than
' walking loaded objects. That is why EntityType and Id must be set before they are used.
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports NHibernate

Namespace Explorer

    <Auditable>
    Public Class ExplorerFolder
        Inherits ElementBase(Of ExplorerFolder, Integer)

#Region " Public Properties "

        <Auditable>
        Public Overridable Property CustomID As String

        ''' <summary>
        ''' The entity type is the scope for custom ID lookups: Exists and SetCustomID both read
        ''' EntityType.Id.
        ''' </summary>
        <Auditable("EntityTypeID")>
        Public Overridable Property EntityType As EntityType
            Get
                Return _entType
            End Get
            Protected Set(value As EntityType)
                _entType = value
            End Set
        End Property
        Private _entType As EntityType

        ''' <summary>
        ''' Gets the ID of the entity type this folder belongs to.
        ''' </summary>
        Public Overridable Function GetEntityTypeID() As Integer
            ' Throws when no entity type has been assigned, because EntityType is dereferenced
            ' directly.
            Return Me.EntityType.Id
        End Function

        <Auditable("parentID")>
        Public Overridable Property Parent As ExplorerFolder
            Get
                Return _parent
            End Get
            Protected Set(value As ExplorerFolder)
                _parent = value
            End Set
        End Property
        Private _parent As ExplorerFolder

        Public Overridable Property Children As ExplorerFolderCollection
            Get
                Return _children
            End Get
            Protected Set(value As ExplorerFolderCollection)
                _children = value
            End Set
        End Property
        ''' <summary>
        ''' The collection is created with this folder as its owner, so every folder starts with an
        ''' empty, non-null child list.
        ''' </summary>
        Private _children As New ExplorerFolderCollection(Me)

        Public Overridable ReadOnly Property Folders As IEnumerable(Of ExplorerFolder)
            Get
                ' Folders and Tabs are deferred LINQ queries, so each enumeration re-reads
                ' Children and reflects later adds, moves or IsTab changes; together they
                ' partition the children.
                Return From ef In Me.Children
                       Where Not ef.IsTab
                       Select ef
            End Get
        End Property

        Public Overridable ReadOnly Property Tabs As IEnumerable(Of ExplorerFolder)
            Get
                Return From ef In Me.Children
                       Where ef.IsTab
                       Select ef
            End Get
        End Property

        Public Overridable ReadOnly Property HasTabs As Boolean
            Get
                Return Tabs.Any
            End Get
        End Property

        <Auditable("ExpressionID")>
        Public Overridable Property Expression As Expressions.NamedExpression

        <Auditable("formID")>
        Public Overridable Property Form As Form

        <Auditable>
        Public Overridable Property Icon As String
            Get
                ' Blank values are stored as Nothing by the setter, and this getter normalises
                ' them too, so callers only ever see Nothing or a non-blank icon.
                Return If(String.IsNullOrWhiteSpace(_icon), Nothing, _icon)
            End Get
            Set(value As String)
                If String.IsNullOrWhiteSpace(value) Then
                    _icon = Nothing
                Else
                    _icon = value
                End If
            End Set
        End Property
        Private _icon As String

        <Auditable>
        Public Overridable Property IsActive As Boolean

        <Auditable>
        Public Overridable Property IsHidden As Boolean

        ' Controls whether or not folder is treated as a tab.
        <Auditable>
        Public Overridable Property IsTab As Boolean

        ''' <summary>
        ''' Gets whether or not a LorroZa form is configured for this folder.
        ''' </summary>
        Public Overridable ReadOnly Property HasForm As Boolean
            Get
                Return (Me.Form IsNot Nothing)
            End Get
        End Property

        Public Overridable ReadOnly Property IsRoot As Boolean
            Get
                Return (Parent Is Nothing)
            End Get
        End Property

        Public Overridable ReadOnly Property IsTabbed As Boolean
            Get
                ' The form class is compared with ordinal, case-sensitive equality, so only the
                ' exact text "TabbedForm" counts; IsFileFolder uses the same test with
                ' "FileFolderForm".
                Return HasForm AndAlso String.Equals(Form.FormClass, "TabbedForm")
            End Get
        End Property

        Public Overridable ReadOnly Property IsParentTabbed As Boolean
            Get
                ' A root folder has no parent, so the null-conditional yields Nothing and the If
                ' falls back to False.
                Return If(Parent?.IsTabbed, False)
            End Get
        End Property

        Public Overridable ReadOnly Property IsFileFolder As Boolean
            Get
                Return HasForm AndAlso String.Equals(Form.FormClass, "FileFolderForm")
            End Get
        End Property

        ''' <summary>
        ''' Process key links to this folder; Delete walks them to remove this folder from each
        ''' key's HiddenFolders before the folder goes away.
        ''' </summary>
        Protected Overridable Property Keys As ISet(Of Processes.ProcessKeyFolder) = New HashSet(Of Processes.ProcessKeyFolder)

        <Auditable>
        Public Overridable Property Sequence As Integer
            Get
                ' The sequence is derived from the folder's position in its parent's Children as
                ' reported by IndexOf, and a root reports -1. A value passed to the setter is not
                ' stored, so order changes only through the collection, for example MoveTo with an
                ' index.
                If Parent IsNot Nothing Then
                    Return Parent.Children.IndexOf(Me)
                Else
                    Return -1
                End If
            End Get
            Set(value As Integer)
            End Set
        End Property

#End Region

#Region " Configuration "

        Protected Sub New()
        End Sub

        Public Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
            ' New folders start active; the protected parameterless constructor leaves IsActive at
            ' its default of False.
            Me.IsActive = True
        End Sub

#End Region

#Region " Public Methods "

        Public Overrides Sub Delete()
            ' Root folders cannot be deleted.
            If Parent Is Nothing Then Return

            ' Children can only be deleted if they are not referenced by a non-hidden key.
            If Parent.Children.Delete(Me) Then Return
            For Each key In Keys
                key.Key.HiddenFolders.Remove(key.Folder)
            Next

            ' Destroy documents.
            DestroyDocuments()

            ' Delete the object.
            MyBase.Delete()
        End Sub

        Public Overridable Sub DeleteForm()
            If HasForm Then
                Dim form = Me.Form
                ' The reference is cleared before the form is deleted, so the folder is never left
                ' pointing at a deleted form even if Delete throws.
                Me.Form = Nothing
                form.Delete()
            End If
        End Sub

        ''' <summary>
        ''' Determines whether or not the specified Custom ID already exists.
        ''' </summary>
        ''' <param name="customID">The Custom ID.</param>
        ''' <returns>True if the Custom ID Exists; otherwise False.</returns>
        Public Overridable Function Exists(customID As String) As Boolean
            ' Uniqueness is checked only within this folder's entity type, so the same custom ID
            ' may exist under a different entity type.
            Return GetQuery("ExplorerFolder.Exists").SetInt32("ent", EntityType.Id).SetString("cid", customID).Exists
        End Function

        Public Overridable Function FileCount() As Long
            ' The entity parameter is bound as a typed Int32 null, so the named query receives a
            ' null eid for the all-entities count rather than a value.
            Return GetQuery("ExplorerFolder.FileCount").SetInt32("fid", Id).SetParameter("eid", Nothing, NHibernateUtil.Int32).Count
        End Function

        Public Overridable Function FileCount(entityID As Integer) As Long
            Return GetQuery("ExplorerFolder.FileCount").SetInt32("fid", Id).SetInt32("eid", entityID).Count
        End Function

        Public Overridable Function GetVirtualPath() As String
            Return GetQuery("ExplorerFolder.GetVirtualPath").SetInt32("id", Id).Result(Of String)
        End Function

        Public Overridable Function HasChildren() As Boolean
            Return GetQuery("ExplorerFolder.HasChildren").SetInt32("id", Id).Exists
        End Function

        Public Overridable Sub MoveTo(dest As ExplorerFolder, Optional index As Integer? = Nothing)
            If Parent Is Nothing Then
                ' A parentless folder with a non-zero Id is a root and may not move. A parentless
                ' folder with Id 0 is simply attached to dest, appended, or inserted at the given
                ' index.
                If Id <> 0 Then
                    Throw New InvalidOperationException("The root folder cannot be moved!")
                End If
                If index Is Nothing Then
                    dest.Children.Add(Me)
                Else
                    dest.Children.Insert(Me, index.Value)
                End If
                Return
            End If

            ' Case: this -> descendant.
            ' Action: Throw exception.
            If IsAncestorOf(dest) Then Throw New InvalidOperationException("Cannot move a folder to itself or its descendants!")

            ' Case: this -> parent -> any.
            ' Action: Perform the move.
            Parent.Children.Move(Me, dest, index)
        End Sub

        ''' <summary>
        ''' Sets a unique Custom ID on the Explorer Folder.
        ''' </summary>
        ''' <param name="customID">The Custom ID.</param>
        ''' <param name="safe">Prevents Exceptions from being thrown if True.</param>
        ''' <returns>True if the Custom ID has been successfully assigned; otherwise False.</returns>
        Public Overridable Function SetCustomID(customID As String, Optional safe As Boolean = False) As Boolean
            ' This check comes first and always throws, even when safe is True, because the
            ' uniqueness query needs EntityType.Id.
            If EntityType Is Nothing Then
                Throw New InvalidOperationException("The Explorer Folder has not been assigned to an Entity Type!")
            End If
            customID = customID.TrimOrNull
            ' The query runs only for a non-null ID that differs from the current one ignoring
            ' case. For example, current "ABC" and input " abc " trim to "abc", skip the query and
            ' are stored as "abc". An input that trims to Nothing clears the ID without any check.
            If customID IsNot Nothing AndAlso Not String.Equals(customID, Me.CustomID, StringComparison.OrdinalIgnoreCase) Then
                If Exists(customID) Then
                    If safe Then
                        Return False
                    Else
                        Throw New ArgumentException("A unique Custom ID is required!")
                    End If
                End If
            End If
            Me.CustomID = customID
            Return True
        End Function

#End Region

#Region " Static Methods "

        Public Shared Sub ClearExpressionReferences(expID As Guid)
            GetQuery("ExplorerFolder.ClearExpressionReferences").SetGuid("exp", expID).Execute
        End Sub

        Public Shared Function IsExpressionReferenced(expID As Guid) As Boolean
            ' The query result must equal exactly 1; any other integer counts as not referenced.
            Return GetQuery("ExplorerFolder.IsExpressionReferenced").SetGuid("exp", expID).Result(Of Integer) = 1
        End Function

        Public Overloads Shared Function Load(id As String) As ExplorerFolder
            ' The id takes the form "entityType:customID", and both parts are trimmed. For
            ' example, "12 : INV" loads entity type "12" with custom ID "INV", while "12:INV:X"
            ' splits into three parts and returns Nothing.
            Dim parts = id.Split(":"c)
            If parts.Length <> 2 Then Return Nothing
            Dim entTypeID = parts(0).Trim
            Dim folderCID = parts(1).Trim
            Return Load(entTypeID, folderCID)
        End Function

        Public Overloads Shared Function Load(entTypeID As String, folderCID As String) As ExplorerFolder
            ' The entity type is bound as a string here, unlike the Int32 binding used in Exists.
            Return GetQuery("ExplorerFolder.Load").SetString("ent", entTypeID).SetString("cid", folderCID).Result(Of ExplorerFolder)
        End Function

#End Region

#Region " Private Methods "

        Protected Overridable Sub DestroyDocuments()
            Dim query = GetQuery("ExplorerFolder.DestroyDocuments").SetInt32("id", Id)
            For Each cid In query.List(Of Guid)
                ' Each document Guid returned by the query is loaded, and any Guid for which Load
                ' returns Nothing is skipped by the null-conditional call.
                Canvas.CanvasDocument.Load(cid)?.Destroy
            Next
        End Sub

        Protected Friend Overridable Sub SetEntityType(entType As EntityType)
            Me.EntityType = entType
        End Sub

        Protected Friend Overridable Sub SetParent(parent As ExplorerFolder)
            Me.Parent = parent
            ' The child inherits its parent's entity type; parent must not be Nothing, because its
            ' EntityType is read.
            Me.EntityType = parent.EntityType
        End Sub

        Private Function IsAncestorOf(dst As ExplorerFolder) As Boolean
            Return GetQuery("ExplorerFolder.IsAncestorOf").SetInt32("src", Id).SetInt32("dst", dst.Id).Result(Of Integer) > 0
        End Function

#End Region

    End Class

End Namespace
