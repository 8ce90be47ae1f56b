' Defines the editor model for an explorer folder and a set of UI objects, one per form type,
' along with static mappings between those objects and the service DTOs. Load copies values from
' Target into the annotated properties, which drive the generated editors, and Save writes them
' back. Icon is assigned before Type in Load, so GetIcon reads whatever Type and Icon held before
' that call. FormMappings picks the concrete class by runtime type and hands the copy to
' AutoMapper, so matching maps must already be configured.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports System.ComponentModel

Namespace ExplorerModel

  <ResourceResolvers.ResourceAssignment(GetType(Global.LorroZa.Web.Resources.Features), "ExplorerFolder")>
  Public Class ExplorerFolderGeneral
    Inherits ExplorerFolderBaseFeature

    ''' <summary>
    ''' Keys are the folder type codes compared against Type in GetIcon, and values are the default
    ''' icon for each type. GetIcon also scans the values, ignoring case, to tell whether the
    ''' current Icon is one of the defaults.
    ''' </summary>
    Private _defaultIcons As New Dictionary(Of String, String) From {
     {"canvas", "text_rich_colored.png"},
     {"list.data", "text_rich_colored.png"},
     {"content.list", "folder_cubes.png"},
     {"file.folder", "folder.png"},
     {"file.explorer", "folder_view.png"},
     {"tabbed", "folder_window.png"},
     {"html.template", "text_rich_colored.png"},
     {"custom", "symbol_at.png"}
    }

    'Actual Data

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.OnChangePostback(False)>
    <Editors.Modifiers.Ignore("IsCreate", False)>
    <ExplorerFolderTypeEditor()>
    Public Property Type As String

    ''' <summary>
    ''' Type and TypeName share order 1 but carry opposite IsCreate flags on Ignore, which refers by
    ''' name to the IsCreate function below.
    ''' </summary>
    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.Lock>
    <Editors.Modifiers.Ignore("IsCreate", True)>
    <Editors.StringEditor>
    Public Property TypeName As String

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Required()>
    <Editors.StringEditor(Max:=50)>
    <Editors.Modifiers.MapErrorCodes(3)>
    Public Property Name As String

    <Editors.Modifiers.Order(3)>
    <Editors.StringEditor(Max:=50)>
    <Editors.Modifiers.MapErrorCodes(0)>
    Public Property CustomID As String

    <Editors.Modifiers.Order(4)>
    <Editors.IconEditor()>
    <Editors.Modifiers.MapErrorCodes(2)>
    Public Property Icon As String

    <Editors.Modifiers.Order(5)>
    <Editors.TextAreaEditor(Max:=1000)>
    <Editors.Modifiers.MapErrorCodes(1)>
    Public Property Description As String

    <Editors.Modifiers.Order(1)>
    <Editors.BooleanEditor()>
    Public Property Active As Boolean

    <Editors.Modifiers.Order(2)>
    <DisplayAsEditor>
    Public Property DisplayAs As Boolean

    Public Property DocumentTypeId As Integer?

    Public Property DocumentTypeName As String

    ''' <summary>
    ''' The editor is bound by string to ExpressionId, ExpressionName, ExpressionList and
    ''' IsAdminOnly, so renaming any of those properties breaks the link.
    ''' </summary>
    <Editors.Modifiers.Order(3)>
    <Editors.ExpressionOrListEditor("ExpressionId", "ExpressionName", "ExpressionList", "IsAdminOnly")>
    Public Property ExpressionId As Guid?

    Public Property ExpressionName As String

    Public Property ExpressionList As EditorList

    Public Property IsAdminOnly As Boolean


    Public Overrides Sub Load()
      Me.CustomID = Target.CustomId
      Me.Description = Target.Description
      Me.Name = Target.Name
      Me.Icon = GetIcon()
      Me.Type = GetFormType()
      ' When Target.Form is Nothing the null-conditional yields Nothing, and the label falls back
      ' to "Empty Folder".
      Me.TypeName = If(Target.Form?.Type.Name, "Empty Folder")
      ' DisplayAs mirrors Target.IsTab, and IsAdminOnly mirrors Target.IsHidden; Save writes both
      ' back the same way.
      Me.DisplayAs = Target.IsTab
      Me.IsAdminOnly = Target.IsHidden

      Me.Active = Target.IsActive
      Me.ExpressionId = Target.ExpressionId
      Me.ExpressionName = Target.ExpressionName
      ' The two fixed choices are rebuilt on every load and are never read back in Save.
      Me.ExpressionList = GetExpressionList()
    End Sub



    Public Overrides Sub Save()
      Me.Target.CustomId = Me.CustomID
      Me.Target.Description = Me.Description
      Me.Target.Name = Me.Name
      Me.Target.Icon = Me.Icon
      ' The selected type code string becomes the target's FormTypeId.
      Me.Target.FormTypeId = Me.Type
      Me.Target.IsTab = Me.DisplayAs
      Me.Target.IsHidden = Me.IsAdminOnly

      Me.Target.IsActive = Me.Active
      Me.Target.ExpressionId = Me.ExpressionId
      Me.Target.ExpressionName = Me.ExpressionName

      ' Document type fields are cleared on every save, whatever DocumentTypeId holds.
      Me.Target.DocumentTypeId = Nothing
      Me.Target.DocumentTypeName = Nothing

    End Sub

    ''' <summary>
    ''' Delegates to Arbiter so the Ignore modifiers, which name this function, can tell create from
    ''' edit.
    ''' </summary>
    Function IsCreate() As Boolean
      Return Arbiter.IsCreateRequired()
    End Function

    Public Function GetIcon() As String
      Dim val As String = Nothing

      ' Example: Type "file.folder" yields "folder.png", while a Type missing from the dictionary,
      ' Nothing included, also yields the "folder.png" fallback through DefaultIfEmpty.
      Dim defaults = From item In _defaultIcons Where item.Key = Type Select item.Value
      Dim defIcon As String = defaults.DefaultIfEmpty("folder.png").FirstOrDefault

      'The user uploaded icons are not guaranteed to have an extension
      'so compensate for this when the settings are actually the default.
      Dim isDefault As Boolean = False
      If Me.Icon IsNot Nothing Then
        ' Example: an Icon of "Folder.PNG" matches the value "folder.png", so isDefault becomes
        ' True and the icon gets replaced by the type's default when creating.
        isDefault = (From item In _defaultIcons Where item.Value.ToLower() = Me.Icon.ToLower()).Count > 0
      End If

      ' When creating, a missing icon or one of the defaults is replaced by the default for the
      ' type, and any other icon keeps Target.Icon. When editing, Target.Icon is always returned.
      If Arbiter.IsCreateRequired Then
        If isDefault OrElse Me.Icon Is Nothing Then
          val = defIcon
        Else
          val = Target.Icon
        End If
      Else
        val = Target.Icon
      End If

      Return val
    End Function

    ''' <summary>
    ''' The values are the strings "false" and "true", not Boolean values.
    ''' </summary>
    Private Function GetExpressionList() As EditorList
      Dim val As New EditorList()
      val.Add(New EditorListItem("Everyone", "false"))
      val.Add(New EditorListItem("Administrators", "true"))
      Return val
    End Function

    ''' <summary>
    ''' The target context is passed to the base feature, which exposes it as Target.
    ''' </summary>
    Sub New(target As TargetContext)
      MyBase.New(target)
    End Sub

  End Class

  ''' <summary>
  ''' Plain data holder for a form type, with no behaviour of its own.
  ''' </summary>
  Public NotInheritable Class FormTypeUIO
    Public Property ID As Integer
    Public Property CustomID As String
    Public Property Icon As String
    Public Property Name As String
    Public Property Description As String
  End Class

  ''' <summary>
  ''' Base class for all form UI objects. Binding returns the runtime type's full name, so each
  ''' subclass reports its own name without overriding it.
  ''' </summary>
  Public Class FormUIO
    Implements Binders.IModelBound

    Public Property Id As Integer
    Public Property Type As FormTypeUIO

    Public ReadOnly Property Binding As String Implements Binders.IModelBound.Binding
      Get
        Return Me.GetType.FullName
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Adds view and view-state identifiers for forms that display a view.
  ''' </summary>
  Public MustInherit Class ViewFormUIO
    Inherits FormUIO

    'View Modifiers
    Public Property ViewId As Integer
    Public Property ViewStateId As String

  End Class


  ''' <summary>
  ''' Adds a second view selection alongside the inherited one, plus a flag choosing between them.
  ''' </summary>
  Public MustInherit Class BuiltinViewFormUIO
    Inherits ViewFormUIO

    Public Property BuiltInViewId As Integer

    Public Property BuiltInViewStateId As String
    Public Property UseBuiltInView As Boolean

  End Class

  Public NotInheritable Class CanvasFormUIO
    Inherits FormUIO

    Public Property CanvasId As Guid

  End Class

  Public NotInheritable Class ContentListFormUIO
    Inherits ViewFormUIO

    Public Property AllowCreateEntity As Boolean
    Public Property DoubleClickMode As DoubleClickMode
    Public Property PromptAfterCreate As Boolean

  End Class

  Public NotInheritable Class CustomFormUIO
    Inherits FormUIO

    Public Property IsNavigationHidden As Boolean
    Public Property URL As String

  End Class

  Public NotInheritable Class FileExplorerFormUIO
    Inherits BuiltinViewFormUIO

    Public Property ExplorerMode As Global.LorroZa.Services.Explorer.Model.FileExplorerMode
  End Class

  Public NotInheritable Class FileFolderFormUIO
    Inherits BuiltinViewFormUIO

    Public Property AllowUploads As Boolean
    Public Property DefaultDocTypeId As Integer?
    Public Property DefaultDocTypeName As String
    Public Property FallbackDocTypeName As String
  End Class


  Public NotInheritable Class HtmlTemplateFormUIO
    Inherits FormUIO

    Public Property ResourceId As Guid?
    Public Property ResourcePath As String

  End Class

  Public NotInheritable Class ListDataFormUIO
    Inherits ViewFormUIO

    Public Property CanvasId As Guid

    Public Property ExtensionId As Integer?
    Public Property ExtensionName As String

    Public Property AllowCreate As Boolean
    Public Property AllowEdit As Boolean
    Public Property AllowDelete As Boolean

  End Class

  ''' <summary>
  ''' Adds no members, but gives the mappings a distinct type for tabbed forms.
  ''' </summary>
  Public NotInheritable Class TabbedFormUIO
    Inherits FormUIO

  End Class

End Namespace

Public Class FormMappings

  ''' <summary>
  ''' Picks the UI class that matches the DTO's runtime type and has AutoMapper build it. A DTO
  ''' matching none of the cases, Nothing included, returns Nothing.
  ''' </summary>
  Public Shared Function DtoToUio(dto As Global.LorroZa.Services.Explorer.Model.FormDTO) As ExplorerModel.FormUIO

    Dim uio As ExplorerModel.FormUIO = Nothing

    ' Select Case True runs the first Case whose TypeOf test is True, so if one DTO class derives
    ' from another, the derived one must come first.
    Select Case True


      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.CanvasFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.CanvasFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.ContentListFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.ContentListFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.CustomFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.CustomFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.FileExplorerFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.FileExplorerFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.FileFolderFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.FileFolderFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.HtmlTemplateFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.ListDataFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.ListDataFormUIO)(dto)

      Case TypeOf dto Is Global.LorroZa.Services.Explorer.Model.TabbedFormDTO
        uio = AutoMapper.Mapper.Map(Of ExplorerModel.TabbedFormUIO)(dto)

    End Select

    Return uio

  End Function

  ''' <summary>
  ''' Reverse of DtoToUio. Each tested UI class is NotInheritable and derives from FormUIO,
  ''' ViewFormUIO or BuiltinViewFormUIO but never from another tested class, so at most one case
  ''' matches. A bare base instance yields Nothing.
  ''' </summary>
  Public Shared Function UioToDto(uio As ExplorerModel.FormUIO) As Global.LorroZa.Services.Explorer.Model.FormDTO

    Dim dto As Global.LorroZa.Services.Explorer.Model.FormDTO = Nothing

    Select Case True
      Case TypeOf uio Is ExplorerModel.CanvasFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.CanvasFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.ContentListFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.ContentListFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.CustomFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.CustomFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.FileExplorerFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.FileExplorerFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.FileFolderFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.FileFolderFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.HtmlTemplateFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.HtmlTemplateFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.ListDataFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.ListDataFormDTO)(uio)

      Case TypeOf uio Is ExplorerModel.TabbedFormUIO
        dto = AutoMapper.Mapper.Map(Of Global.LorroZa.Services.Explorer.Model.TabbedFormDTO)(uio)

    End Select

    Return dto
  End Function

End Class
