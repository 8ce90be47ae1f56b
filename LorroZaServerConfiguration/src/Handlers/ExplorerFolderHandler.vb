' Builds a tree of explorer folders from nested "folder" XML elements and later walks the same
' nesting again to update the forms attached to those folders. ImportFolders descends depth-first
' and opens a fresh data session for each folder. Inside that session it reloads the parent by ID,
' creates the folder and its form, persists and flushes them, and registers the XML id against the
' new database id. UpdateFolders follows the same nesting and fetches each folder by its XML id
' through the task, so it depends on the import pass having run first.
Imports System.Xml.Linq

Imports Sydatra.Core.Extensions
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Extensions
Imports LorroZa.Server.Configuration.ImportHandler

Namespace Handlers
Friend MustInherit Class ExplorerFolderHandler
	Inherits FormHandler

#Region " Constructors "

    Protected Sub New(ByVal task As ImportTask)
        MyBase.New(task)
    End Sub

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' The parent travels as an ID rather than an object because each child is built in its own
    ''' session and the parent is reloaded there. For A containing B (which contains D) and C, the
    ''' order is B, D, C.
    ''' </summary>
    Protected Sub ImportFolders(ByVal parentID As Integer, ByVal folders As XElement)
        For Each f As XElement In folders.Elements("folder")
            Dim ID As Integer
            Using session As New Sydatra.Data.DataSession
                Dim parent = ExplorerFolder.Load(parentID)
                ' Only the Id leaves the session; the recursion below runs after the session is
                ' disposed.
                ID = ImportFolder(parent, f).Id
            End Using
            ImportFolders(ID, f)
        Next
    End Sub

    ''' <summary>
    ''' Updates are applied parent-first: each folder is updated before any folder nested inside it.
    ''' </summary>
    Protected Sub UpdateFolders(ByVal parent As XElement)
        For Each f As XElement In parent.Elements("folder")
            UpdateFolder(f)
            UpdateFolders(f)
        Next
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The folder is added to its parent's children before Persist, and the custom ID is set only
    ''' after Persist. The flush writes pending changes before the id mapping is recorded.
    ''' </summary>
    Private Function ImportFolder(ByVal parent As ExplorerFolder, ByVal e As XElement) As ExplorerFolder
        'Get Details
        Dim name = GetString(e.Elements("name"))
        Dim desc = GetString(e.Elements("desc"))

        'Create object
        If Log.IsDebugEnabled Then Log.DebugFormat("Creating Explorer Folder: {0} ...", name)
        Dim folder As New ExplorerFolder(name, desc)
        With folder
            .Icon = e.@icon
            ' Active is given True while hidden and tab are given False, so a folder with none of
            ' these attributes is active, visible and not a tab.
            .IsActive = ImportHandler.ParseBoolean(e.@active, True)
            .IsHidden = ImportHandler.ParseBoolean(e.@hidden, False)
            .IsTab = ImportHandler.ParseBoolean(e.@tab, False)
            ' The nex attribute is handed to NamedExpression.Load, so it names an expression
            ' created by the expression import.
            If e.@nex IsNot Nothing Then
                .Expression = Core.Expressions.NamedExpression.Load(e.@nex)
            End If
        End With

        'Import form
        If e.Elements("form").Any Then ImportForm(folder, e.Elements("form").First)

        'Persist
        parent.Children.Add(folder)
        folder.Persist()
        If Not String.IsNullOrWhiteSpace(e.@cid) Then
            folder.SetCustomID(e.@cid, False)
        End If
        Sydatra.Data.CurrentSession.Flush()

        'Register
        Dim id = Integer.Parse(e.@id)
        ' Integer.Parse throws if the id attribute is missing or not numeric. The mapping lets
        ' later elements that refer to this XML id reach the created folder.
        Task.RegisterID(Of ExplorerFolder)(id, folder.Id)

        'Return Object
        Return folder
    End Function

    ''' <summary>
    ''' The form type is looked up by the type attribute. The FormClass string of the created form
    ''' then picks which class-specific attributes are read. A class not listed here gets the bare
    ''' form with no extra settings.
    ''' </summary>
    Private Sub ImportForm(ByVal folder As ExplorerFolder, ByVal e As XElement)
        'Find Form Type
        Dim type = FormType.Load(e.@type)
        If type Is Nothing Then FailTask(String.Format("Form Type '{0}' does not exist.", e.@type))

        'Create the form
        SetAction("Creating {0}: {1} ...", type.Name, folder.Name)
        folder.Form = type.CreateForm
        Select Case folder.Form.FormClass
            Case "ContentListForm"
                Dim clForm = CType(folder.Form, ContentListForm)
                clForm.AllowCreateEntity = ImportHandler.ParseBoolean(e.@create, True)
                clForm.PromptAfterCreate = ImportHandler.ParseBoolean(e.@prompt, True)
                If Not String.IsNullOrWhiteSpace(e.@mode) Then
                    clForm.DoubleClickMode = e.@mode.ToEnum(Of Services.Explorer.Model.DoubleClickMode)(True)
                End If
            Case "CustomForm"
                Dim lForm = CType(folder.Form, CustomForm)
                lForm.IsNavigationHidden = ImportHandler.ParseBoolean(e.@hideNav, False)
                lForm.URL = GetString(e.Elements("url"))
            Case "ListDataForm"
                Dim ldForm = CType(folder.Form, ListDataForm)
                ' The ext attribute is an XML id of an extension, resolved through the task rather
                ' than used as a database id.
                Dim ext = Task.LoadExtension(Integer.Parse(e.@ext))
                ldForm.SetExtension(ext)
                ldForm.IsCreateAllowed = ImportHandler.ParseBoolean(e.@createLD, True)
                ldForm.IsDeleteAllowed = ImportHandler.ParseBoolean(e.@deleteLD, True)
                ldForm.IsUpdateAllowed = ImportHandler.ParseBoolean(e.@updateLD, True)
            Case "FileExplorerForm"
                Dim feForm = CType(folder.Form, FileExplorerForm)
                If Not String.IsNullOrWhiteSpace(e.@rollup) Then
                    feForm.ExplorerMode = e.@rollup.ToEnum(Of Services.Explorer.Model.FileExplorerMode)(True)
                End If
                feForm.UseBuiltInView = ImportHandler.ParseBoolean(e.@defView, True)
            Case "FileFolderForm"
                Dim ffForm = CType(folder.Form, FileFolderForm)
                ffForm.AllowUploads = ImportHandler.ParseBoolean(e.@upload, True)
            Case "HtmlTemplateForm"
                Dim tForm = CType(folder.Form, HtmlTemplateForm)
                Dim path = GetString(e.Elements("path"))
                ' A template resource is attached only when GetString yields a non-Nothing path.
                If path IsNot Nothing Then tForm.Resource = Task.LoadResource(path)
        End Select

    End Sub

    ''' <summary>
    ''' Only the form is updated, and only when the XML carries a form element and the stored folder
    ''' already has a form.
    ''' </summary>
    Private Sub UpdateFolder(ByVal e As XElement)
        Dim id = Integer.Parse(e.@id)
        Dim folder = Task.LoadExplorerFolder(id)
        If e.Elements("form").Any AndAlso folder.Form IsNot Nothing Then
            UpdateForm(folder.Form, e.Elements("form").First)
        End If
    End Sub

    Private Sub UpdateForm(ByVal form As Form, ByVal e As XElement)
        ' View forms get their view updated in addition to whichever class-specific case below
        ' matches.
        If TypeOf form Is ViewForm Then
            UpdateView(CType(form, ViewForm).View, e)
        End If
        Select Case form.FormClass
            Case "CanvasForm"
                Dim cnvsForm = CType(form, CanvasForm)
                UpdateCanvas(cnvsForm.Document, e.Elements("doc"))
            Case "ListDataForm"
                Dim ldForm = CType(form, ListDataForm)
                UpdateCanvas(ldForm.Document, e.Elements("doc"))
            Case "FileFolderForm"
                Dim ffForm = CType(form, FileFolderForm)
                Dim i = ParseInteger(e.@doc)
                ' When ParseInteger yields Nothing, the folder's default document type is left
                ' unchanged. Otherwise the number is treated as an XML id of a document type.
                If i IsNot Nothing Then ffForm.DefaultDocType = Task.LoadDocumentType(CInt(i))
        End Select
    End Sub

#End Region
End Class
End Namespace
