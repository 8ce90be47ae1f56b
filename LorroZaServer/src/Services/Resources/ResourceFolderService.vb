Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports System.IO
Imports System.Linq
Imports System.Text
Imports LorroZa.Core.Resources
Imports LorroZa.Services.Resources
Imports System.Collections.Generic
Imports LorroZa.Server.Configuration

Namespace Services.Resources

  Friend NotInheritable Class ResourceFolderService
    Inherits ServiceHost(Of IResourceFolderService, ResourceFolderService)
    Implements IResourceFolderService

    ''' <summary>
    ''' Adds a new folder to the database.
    ''' </summary>
    <SessionOperation>
    Friend Function AddFolder(ByVal src As FolderDTO) As ServiceResponse(Of Guid?) Implements IResourceFolderService.AddFolder

      ' Cleaned values are written back into src so the uniqueness check and the stored folder
      ' both see the same text. For example, "  Reports " becomes "Reports".
      src.Name = ValidateName(src.Name)
      src.Description = ValidateDescription(src.Description)

      'Get parent
      Dim parent = GetParent(src.ParentID)

      'Verify it doesn't already exist.
      ValidateNameIsUnique(parent, src.Name)

      'Copy properties
      Dim folder = Resource.CreateFolder(parent, src.Name)
      folder.Description = src.Description

      'Save the folder
      folder.Persist()

      'Return the ID of the folder
      Return New ServiceResponse(Of Guid?)(folder.Id)

    End Function

    ''' <summary>
    ''' Loads a folder based on ID.
    ''' </summary>
    <SessionOperation>
    Friend Function LoadFolder(ByVal id As Guid) As ServiceResponse(Of FolderDTO) Implements IResourceFolderService.LoadFolder

      Dim folder = ConvertFolder(GetFolder(id))
      Return New ServiceResponse(Of FolderDTO)(folder)

    End Function

    ''' <summary>
    ''' Saves a folder.
    ''' </summary>
    <SessionOperation>
    Friend Function SaveFolder(ByVal src As FolderDTO) As ServiceResponse Implements IResourceFolderService.SaveFolder

      ' Uniqueness is checked below only when the name differs ignoring case, so the folder is not
      ' rejected for clashing with itself.
      src.Name = ValidateName(src.Name)
      src.Description = ValidateDescription(src.Description)

      'Load source into existing as the provider
      'hands over an instantiated object.
      Dim existing = GetFolder(src.ID)

      'Copy properties
      If String.Equals(src.Name, existing.Name, StringComparison.OrdinalIgnoreCase) = False Then

        'Name is changing, make sure it's not a duplicate
        ValidateNameIsUnique(existing.Parent, src.Name)

        'Change the name
        existing.SetName(src.Name)

      End If

      'Change the description
      existing.Description = src.Description

      'Success
      Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Gets a folder listing indicated by parent.
    ''' </summary>
    <SessionOperation>
    Friend Function GetFolders(ByVal parentID As Guid?) As ServiceResponse(Of FolderCollection) Implements IResourceFolderService.GetFolders

      'Create results
      Dim folders = New FolderCollection()

      'Create folder listing
      For Each folder In Resource.GetFolders(parentID)
        folders.Add(ConvertFolder(folder))
      Next

      'Return the results
      Return New ServiceResponse(Of FolderCollection)(folders)

    End Function

    ''' <summary>
    ''' Gets the chain of parents for a specific folder as indicated by ID.
    ''' </summary>
    <SessionOperation>
    Friend Function GetFolderPath(ByVal folderID As Guid) As ServiceResponse(Of FolderCollection) Implements IResourceFolderService.GetFolderPath

      Dim folder As Resource = GetFolder(folderID)
      Dim folders As New FolderCollection()

      ' Walks up until the root, whose Parent is Nothing; inserting at index 0 keeps the list
      ' ordered root first, ending with the requested folder. Guid.Empty gives an empty list.
      While folder IsNot Nothing

        'Add at the beginning
        folders.Insert(0, ConvertFolder(folder))

        folder = folder.Parent

      End While

      'Return the results
      Return New ServiceResponse(Of FolderCollection)(folders)

    End Function

    ''' <summary>
    ''' Gets the tree nodes for a folder.
    ''' </summary>
    <SessionOperation>
    Friend Function GetTreeNodes(ByVal req As TreeNodeRequest) As ServiceResponse(Of ResourceTreeNodeCollection) Implements IResourceFolderService.GetTreeNodes

      'Get the parent of the folder listing
      Dim parent As Resource = GetFolder(req.FolderID)

      'Create a default node for the parent
      Dim parentNode As ResourceTreeNodeDTO = Convert(parent, True)

      'Create the set of expanded folders
      Dim expand As New HashSet(Of Guid)(req.Expanded)

      'Add nodes as requested
      AddTreeNodes(parentNode, parent, expand)

      'Return the results
      Return New ServiceResponse(Of ResourceTreeNodeCollection)(parentNode.Nodes)

    End Function

#Region " Helpers "

    ''' <summary>
    ''' Adds tree nodes recursively.
    ''' </summary>
    Private Shared Sub AddTreeNodes(ByVal parentNode As ResourceTreeNodeDTO, ByVal parent As Resource, ByVal expand As HashSet(Of Guid))

      'Define default values
      Dim parentID As Guid? = If(parent Is Nothing, New Guid?(), New Guid?(parent.ID))

      For Each folder In Resource.GetFolders(parentID)

        'Get expanded value
        Dim expanded As Boolean = expand.Contains(folder.ID)

        'Convert node
        Dim node As ResourceTreeNodeDTO = Convert(folder, expanded)
        ' HasNodes on the parent is set to True only once a child is found; an expanded folder
        ' with no subfolders is never marked here.
        parentNode.Nodes.Add(node)

        'Mark it has nodes
        parentNode.HasNodes = True

        ' Only folders whose IDs are in the expanded set are filled recursively; the rest just
        ' report whether they have subfolders, so a collapsed branch costs one check instead of a
        ' full walk.
        If expanded Then

          'Populate all nodes for this element
          AddTreeNodes(node, folder, expand)

        Else

          'Just find out if it has children
          node.HasNodes = folder.HasSubFolders()

        End If

      Next

    End Sub

    ''' <summary>
    ''' Converts a folder to it's tree node equivalent.
    ''' </summary>
    Private Shared Function Convert(ByVal src As Resource, ByVal expanded As Boolean) As ResourceTreeNodeDTO

      ' Nothing stands for the root, shown as a node named "Resources" with no ID.
      If src Is Nothing Then
        Return New ResourceTreeNodeDTO() With
        {
          .Name = "Resources",
          .Expanded = expanded
        }
      End If

      Return New ResourceTreeNodeDTO() With
      {
        .ID = src.ID,
        .ParentID = src.Parent?.ID,
        .Name = src.Name,
        .Expanded = expanded
      }

    End Function

    ''' <summary>
    ''' Converts a folder to its data transfer object.
    ''' </summary>
    Private Shared Function ConvertFolder(ByVal src As Resource) As FolderDTO

      'Create default
      Dim dest As New FolderDTO() With
      {
        .ID = src.ID,
        .Name = src.Name,
        .Description = src.Description,
        .Path = src.GetPath("\"),
        .HasSubFolders = src.HasSubFolders(),
        .CreatedBy = src.CreatedBy,
        .CreatedDate = src.CreatedDate,
        .ChangedBy = src.ChangedBy,
        .ChangedDate = src.ChangedDate
      }

      'Get parent
      If src.Parent IsNot Nothing Then
        ' ParentID stays unset for folders at the root.
        dest.ParentID = src.Parent.ID
      End If

      Return dest

    End Function

    ''' <summary>
    ''' Loads a folder based on ID.
    ''' </summary>
    Private Shared Function GetFolder(ByVal folderID As Guid?) As Resource

      Dim folder As Resource = Nothing

      ' A missing ID and Guid.Empty are treated alike and yield Nothing, which callers take as the
      ' root of the resource tree.
      If folderID.HasValue AndAlso folderID.Value <> Guid.Empty Then

        'Load the folder
        folder = Resource.Load(folderID.Value)

        'Make sure it loaded
        If folder Is Nothing Then
          Throw New ServiceException(ResourceError.FolderNotFound, My.Resources.Resources.RESOURCE_FOLDER_NOT_FOUND)
        End If

        'Double check it was a folder
        If folder.IsFolder = False Then
          Throw New ServiceException(ResourceError.FolderNotFound, My.Resources.Resources.RESOURCE_IS_NOT_FOLDER)
        End If

      End If

      Return folder

    End Function

    ''' <summary>
    ''' Loads the parent element for a request, makes sure it's a folder.
    ''' </summary>
    Private Shared Function GetParent(ByVal folderID As Guid?) As Resource

      Dim folder As Resource = Nothing

      ' As in GetFolder, a missing or empty ID places the new folder at the root; only a supplied
      ' ID must name an existing folder.
      If folderID.HasValue AndAlso folderID.Value <> Guid.Empty Then

        'Load the folder
        folder = Resource.Load(folderID.Value)

        'Make sure it loaded
        If folder Is Nothing Then
          Throw New ServiceException(ResourceError.ParentNotFound, My.Resources.Resources.RESOURCE_PARENT_NOT_FOUND)
        End If

        'Double check it was a folder
        If folder.IsFolder = False Then
          Throw New ServiceException(ResourceError.ParentNotFound, My.Resources.Resources.RESOURCE_PARENT_NOT_FOLDER)
        End If

      End If

      Return folder

    End Function

    ''' <summary>
    ''' Trims and validates the description.
    ''' </summary>
    Private Shared Function ValidateDescription(ByVal desc As String) As String

      ' Blank or whitespace-only descriptions are stored as Nothing rather than an empty string.
      If String.IsNullOrWhiteSpace(desc) Then

        'No data, bye bye!
        desc = Nothing

      Else

        'Remove white space
        desc = desc.Trim()

        ' Length is measured after trimming, so surrounding spaces do not count toward the
        ' 1000-character limit.
        If desc.Length > 1000 Then
          Throw New ServiceException(ResourceError.DescriptionTooBig, My.Resources.Resources.RESOURCE_DESC_TOO_LONG, 1000)
        End If

      End If

      Return desc

    End Function

    ''' <summary>
    ''' Trims and validates the name.
    ''' </summary>
    Private Shared Function ValidateName(ByVal name As String) As String

      If String.IsNullOrWhiteSpace(name) Then
        Throw New ServiceException(ResourceError.NameRequired, My.Resources.Resources.RESOURCE_NAME_REQUIRED)
      End If

      'Remove white space
      name = name.Trim()

      ' Checked after trimming, so leading and trailing spaces do not count toward the
      ' 255-character limit.
      If name.Length > 255 Then
        Throw New ServiceException(ResourceError.NameRequired, My.Resources.Resources.RESOURCE_NAME_TOO_LONG, 255)
      End If

      'Get invalid characters, convert to a list...
      Dim invalid = name.Intersect(Path.GetInvalidFileNameChars())
      ' Intersect yields each offending character once, in the order it first appears. For
      ' example, "a<b>c<" is reported as " < >".
      If invalid.Any() Then

        Dim list = GetVisible(invalid)
        Throw New ServiceException(ResourceError.NameRequired, "Name contains invalid characters: {0}", list)

      End If

      'Trimmed
      Return name

    End Function

    ''' <summary>
    ''' Validates the name is unique.
    ''' </summary>
    Private Shared Sub ValidateNameIsUnique(ByVal parent As Resource, ByVal name As String)

      ' The lookup covers files as well as folders under the same parent, so a folder cannot share
      ' a name with a file there; the message says which kind clashed.
      Dim existing = Resource.LoadByName(parent, name)

      'Make sure there is no resource with the same name!
      If existing IsNot Nothing Then
        If existing.IsFolder Then
          Throw New ServiceException(ResourceError.NameRequired, My.Resources.Resources.RESOURCE_DUPLICATE_FOLDER, name)
        Else
          Throw New ServiceException(ResourceError.NameRequired, My.Resources.Resources.RESOURCE_DUPLICATE_FILE, name)
        End If
      End If

    End Sub

    ''' <summary>
    ''' Gets the visible characters for a set of bad characters.
    ''' </summary>
    Private Shared Function GetVisible(ByVal chars As IEnumerable(Of Char)) As String

      Dim result As New StringBuilder()
      For Each ch In chars
        ' Control characters are left out because they would not show in the message, so the list
        ' can be empty when every offending character is a control character.
        If Char.IsControl(ch) = False Then
          result.Append(" ").Append(ch)
        End If
      Next

      Return result.ToString()

    End Function

#End Region

  End Class

End Namespace
