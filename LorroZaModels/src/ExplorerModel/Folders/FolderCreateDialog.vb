' Creates child folders under a given parent folder and returns them as tree nodes.
' FolderCreateDialogDesignableList offers the list-data extensions from the extension service and
' builds a ListDataForm bound to the chosen one. FolderCreateDialog offers every form type, and
' its shared Save makes either a form-backed folder or a plain one. Each save path adds the new
' folder to the parent's Children before calling Persist.
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Extensions
Imports Sydatra.Services

Namespace ExplorerModel.Folders

  Public Class FolderCreateDialogDesignableList

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only this constructor calls Populate. The parameterless one leaves FolderTypeId at 0 and
    ''' ListExtensions empty, so Save then depends on values set from outside.
    ''' </summary>
    Public Sub New(parentFolderId As Integer)
      Me.ParentFolderId = parentFolderId
      Me.Populate()
    End Sub

    Public Property FolderTypeId As Integer

    Public Property ParentFolderId As Integer

    Public Property ExtensionId As Integer?

    Public Property ListExtensions As New List(Of Object)

    Private Sub Populate()
      'NOTE: system assumption is that this is for creating ListPage folders only

      FolderTypeId = FormType.Load("list.data").Id

      ' Each extension becomes an anonymous object with lowercase id, name and description members
      ' for the client list.
      Dim svc As IExtensionService = New ExtensionServiceClient()
      Dim response As ServiceResponse(Of ExtensionCollection) = svc.ListDataExtensions()
      For Each item As ExtensionDTO In response.Data
        ListExtensions.Add(New With {
                           .id = item.ID,
                           .name = item.Name,
                           .description = item.Description
                           })
      Next

    End Sub

    Public Function Save() As Object
      Dim folder As ExplorerFolder = Nothing

      Dim parentFolder As ExplorerFolder = ExplorerFolder.Load(Me.ParentFolderId)

      'create new folder
      Dim listFormType As FormType = FormType.Load(Me.FolderTypeId)
      Dim listForm = CType(listFormType.CreateForm(), ListDataForm)
      ' ExtensionId.Value throws InvalidOperationException when no extension was chosen, before
      ' any folder is created.
      listForm.SetExtension(Core.Extensions.Extension.Load(Me.ExtensionId.Value))

      ' The default name joins "New " and the form type name, so a form type named "List" gives
      ' "New List".
      folder = New ExplorerFolder(String.Format("New {0}", listFormType.Name))
      folder.Form = listForm
      folder.Icon = listFormType.Icon

      'save folder to the database
      parentFolder.Children.Add(folder)
      ' The folder is attached to its parent first, then persisted.
      folder.Persist()

      Return New ExplorerModelTreeNode(folder)
    End Function

  End Class

  Public Class FolderCreateDialog

    Public Sub New()

    End Sub

    Public Sub New(parentFolderId As Integer)
      Me.ParentFolderId = parentFolderId
    End Sub

    Public Property ParentFolderId As Integer

    Public Property Types As New List(Of ExplorerFolderTypeInfo)

    Public Function GetClientInitData() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object) From {
          {"formTypes", GetFormTypes()},
          {"parentFolderId", ParentFolderId}
      }
    End Function

    ''' <summary>
    ''' A Nothing formTypeId selects the plain folder path. Otherwise the form type is loaded and a
    ''' new form instance is created for the folder.
    ''' </summary>
    Public Shared Function Save(parentFolderId As Integer, formTypeId As Integer?) As ExplorerModelTreeNode
      Dim parent As ExplorerFolder = Nothing
      Dim newFolder As ExplorerFolder = Nothing

      'get the folder that's creating the child
      parent = ExplorerFolder.Load(parentFolderId)
      If formTypeId.HasValue Then
        newFolder = CreateFolderWithForm(parent, FormType.Load(formTypeId.Value).CreateForm())
      Else
        newFolder = CreateFolderWithoutForm(parent)
      End If

      Return New ExplorerModelTreeNode(newFolder)
    End Function

    Private Shared Function CreateFolderWithForm(parent As ExplorerFolder, folderForm As Form) As ExplorerFolder
      ' The folder is named after the form's type and later takes that type's icon.
      Dim folder As New ExplorerFolder(String.Format("New {0}", folderForm.FormType.Name))

      parent.Children.Add(folder)
      folder.Form = folderForm
      folder.Icon = folderForm.FormType.Icon
      folder.Persist()

      Return folder
    End Function

    Private Shared Function CreateFolderWithoutForm(parent As ExplorerFolder) As ExplorerFolder
      ' Plain folders always get the fixed name "New Folder" and the FOLDER.PNG icon.
      Dim folder As New ExplorerFolder("New Folder")

      parent.Children.Add(folder)
      folder.Icon = "FOLDER.PNG"
      folder.Persist()

      Return folder
    End Function

    Private Function GetFormTypes() As List(Of ExplorerFolderTypeInfo)
      Dim result As New List(Of ExplorerFolderTypeInfo)

      ' Lists every form type with no filtering, for the "formTypes" entry of the client init
      ' data.
      For Each ft In FormType.List()
        result.Add(New ExplorerFolderTypeInfo() With {
          .id = ft.Id,
          .icon = ft.Icon,
          .name = ft.Name,
          .description = ft.Description
        })
      Next

      Return result
    End Function

    Public Class ExplorerFolderTypeInfo

      Public Property id As Integer

      Public Property icon As String

      Public Property name As String

      Public Property description As String

    End Class

  End Class

End Namespace
