' Maps an explorer folder to an editable view model and writes the edits back. FolderModel copies
' folder state in its constructor, and data annotations check its editable fields. FeatureGeneral
' is a feature bound to a folder target: Populate fills Data, the client data methods expose parts
' of it, and Save copies the edited values onto the target, raising a rule violation when the
' custom ID is already taken. The shared Delete refuses folders that still hold files.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Core.Validation
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Explorer
Imports LorroZa.Web
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Models.Common
Imports Sydatra.Client.Environment

Namespace ExplorerModel.Folders
    Public Class FolderModel
        Public Sub New(folder As ExplorerFolder)
            ' A missing folder is reported through RuleViolationManager before any of its members
            ' are read.
            If folder Is Nothing Then
                RuleViolationManager.Throw("The explorer folder no longer exists.")
            End If

            Me.CustomId = folder.CustomId
            Me.Description = folder.Description
            ' HasChildren and HasTabs only record whether the counts are above zero; the Children
            ' list is not filled here and stays empty.
            Me.HasChildren = (folder.Children.Count > 0)
            Me.HasTabs = (folder.Tabs.Count > 0)
            Me.Icon = folder.Icon
            Me.ID = folder.Id
            Me.IsHidden = folder.IsHidden
            Me.IsTab = folder.IsTab
            Me.IsActive = folder.IsActive
            Me.Name = folder.Name

            ' A folder without a form leaves FormId as Nothing and shows the fixed label "Empty
            ' Folder" as its form name.
            If folder.Form IsNot Nothing Then
                Me.FormId = folder.Form.Id
                Me.FormName = folder.Form.FormType.Name
            Else
                Me.FormName = "Empty Folder"
            End If

            ' True only when the parent exists, has a form, and that form's type is a TabbedForm.
            ' AndAlso short-circuits, so a root folder or a parent without a form yields False
            ' without touching a null member.
            Me.IsChildOfTabbedFolder = (folder.Parent IsNot Nothing AndAlso folder.Parent.Form IsNot Nothing AndAlso folder.Parent.Form.FormType.IsFormType(Of TabbedForm))
        End Sub

        ''' <summary>
        ''' Creates an empty instance, which FeatureGeneral uses as its initial Data.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Property FormId As Integer?
        Public Property FormName As String
        Public Property HasChildren As Boolean

        ''' <summary>
        ''' Optional, since empty passes CustomIdPattern; when supplied it must match that pattern
        ''' and be at most 50 characters.
        ''' </summary>
        <CustomIdPattern()>
        <StringLength(50)>
        Public Property CustomId As String

        <Required()>
        <StringLength(50)>
        Public Property Name As String

        <StringLength(1000)>
        Public Property Description As String

        <StringLength(50)>
        Public Property Icon As String

        Public Property ID As Integer?

        Public Property IsHidden As Boolean
        Public Property IsActive As Boolean
        Public Property IsTab As Boolean
        Public Property Children As New List(Of FolderModel)
        Public Property HasTabs As Boolean
        Public Property IsChildOfTabbedFolder As Boolean

        ''' <summary>
        ''' Loads the folder by id and refuses deletion when FileCount is above zero; a folder with
        ''' 0 files is deleted.
        ''' </summary>
        Public Shared Sub Delete(folderId As Integer)
            Dim folder As ExplorerFolder = Nothing
            folder = PersistableBase(Of ExplorerFolder, Integer).Load(folderId)

            If folder.FileCount > 0 Then
                RuleViolationManager.Throw("The folder cannot be deleted because it contains one or more files.")
            End If

            folder.Delete()

        End Sub

    End Class

    ''' <summary>
    ''' Feature over an ExplorerFolder target that wraps it in a FolderModel for editing.
    ''' </summary>
    Public Class FeatureGeneral
        Inherits Feature(Of ExplorerFolder)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property Data As New FolderModel

        Public Property IsSystemAdministrator As Boolean

        Public Overrides Sub Populate()
            ' Without a target, Data stays the empty FolderModel and IsSystemAdministrator stays
            ' False.
            If Me.HasTarget Then
                Me.Data = New FolderModel(Me.Target)
                Me.IsSystemAdministrator = User.GetCurrentUser.IsSysAdmin()
            End If
        End Sub

        ''' <summary>
        ''' The initial client data carries only id and name, while GetClientResultData also adds
        ''' the icon and the tab and hidden flags.
        ''' </summary>
        Public Overrides Function GetClientInitData() As Generic.Dictionary(Of String, Object)
            Return New Generic.Dictionary(Of String, Object) From {
                {"id", Me.Data.ID},
                {"name", Me.Data.Name}
            }
        End Function

        Public Overrides Function GetClientResultData() As Generic.Dictionary(Of String, Object)
            Return New Generic.Dictionary(Of String, Object) From {
                {"id", Me.Data.ID},
                {"name", Me.Data.Name},
                {"icon", Me.Data.Icon},
                {"isTab", Me.Data.IsTab},
                {"isHidden", Me.Data.IsHidden}
            }
        End Function

        ''' <summary>
        ''' Copies only the editable fields onto the target; derived values such as HasChildren,
        ''' FormName and IsChildOfTabbedFolder are never written back.
        ''' </summary>
        Public Overrides Sub Save()
            Me.Target.Name = Me.Data.Name
            Me.Target.Icon = Me.Data.Icon
            Me.Target.Description = Me.Data.Description
            Me.Target.IsHidden = Me.Data.IsHidden
            Me.Target.IsTab = Me.Data.IsTab
            Me.Target.IsActive = Me.Data.IsActive

            ' When SetCustomId returns False, the rule violation is tied to Data.CustomId through
            ' the lambda, so the message is reported against that field.
            If Not Me.Target.SetCustomId(Me.Data.CustomId, True) Then
                RuleViolationManager.Throw(Of FeatureGeneral, String)(Me, Function(o) o.Data.CustomId, "The specified Custom ID is already in use.")
            End If
        End Sub
    End Class
End Namespace
