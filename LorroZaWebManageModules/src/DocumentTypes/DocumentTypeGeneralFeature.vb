' Binds the general settings of a document type to editable properties, with attributes choosing
' each property's editor, display order, length limits and error-code mapping. Load copies values
' from Target into the properties and Save writes them back, so both methods must be kept in step
' when a field is added. IsPristineDefault and IsCurrentDefault are referenced by name from the
' Lock and Ignore attributes, which tie the IsDefault, IsAssignable and RestrictAssignmentTo
' editors to the document type's default flag.
Imports LorroZa.Client.Shared
Imports LorroZa.Services
Imports LorroZa.Services.Search
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Manage.Modules.DocumentTypes
Imports LorroZa.Web.Manage.Modules.EntityTypes
Imports LorroZa.Web.Shared.Modules.DocumentTypes
Imports LorroZa.Web.Shared.Modules.EntityTypes
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace DocumentTypes
  <ResourceAssignment(GetType(Web.Resources.Features), "DocumentType")>
  Public Class DocumentTypeGeneralFeature
    Inherits Feature(Of DocumentTypeUIO)

#Region "Constructors"

    ''' <summary>
    ''' Creates a DocumentTypeGeneralFeature instance
    ''' </summary>
    Public Sub New(target As TargetContext)
      MyBase.New(target)
    End Sub

#End Region

#Region "Properties"

    <Editors.Modifiers.Order(1)>
    <Modifiers.Required>
    <StringEditor(Max:=50)>
    <Modifiers.MapErrorCodes(9)>
    Public Property Name As String

    <Editors.Modifiers.Order(2)>
    <Modifiers.CustomID>
    <StringEditor(Max:=50)>
    <Modifiers.MapErrorCodes(7)>
    Public Property CustomID As String

    <Editors.Modifiers.Order(3)>
    <StringEditor(Max:=50)>
    <Modifiers.MapErrorCodes(6)>
    Public Property Category As String

    <Editors.Modifiers.Order(4)>
    <TextAreaEditor(Max:=1000)>
    <Modifiers.MapErrorCodes(8)>
    Public Property Description As String

    <Editors.Modifiers.Order(5)>
    <BooleanEditor()>
    <Modifiers.OnChangePostback(False)>
    <Modifiers.Lock("IsPristineDefault", True)>
    Public Property IsDefault As Boolean

    <Editors.Modifiers.Order(1)>
    <BooleanEditor()>
    <Modifiers.Ignore("IsCurrentDefault", True)>
    Public Property IsAssignable As Boolean

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Ignore("IsCurrentDefault", True)>
    <RestrictAssignmentToEditor>
    Public Property RestrictAssignmentTo As New LorroZa.Services.DocumentTypes.EntityTypeCollection

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads this instance
    ''' </summary>
    Public Overloads Overrides Sub Load()
      Category = Target.Category
      CustomID = Target.CustomId
      Description = Target.Description
      IsAssignable = Target.IsAssignable
      IsDefault = Target.IsDefault
      Name = Target.Name
      ' The collection is taken from Target.EntityTypes as given, with no mapping step.
      RestrictAssignmentTo = Target.EntityTypes
    End Sub

    ''' <summary>
    ''' Saves this instance
    ''' </summary>
    Public Overloads Overrides Sub Save()
      Target.Category = Category
      Target.CustomId = CustomID
      Target.Description = Description
      Target.IsAssignable = IsAssignable
      Target.IsDefault = IsDefault
      Target.Name = Name
      ' Save mirrors Load field for field, including the collection, so a property left out of
      ' either method is silently not loaded or not saved.
      Target.EntityTypes = RestrictAssignmentTo
    End Sub

    ''' <summary>
    ''' Reads PristineTarget rather than Target, so it reports the default flag as it was before any
    ''' edits in this session.
    ''' </summary>
    Public Function IsPristineDefault() As Boolean
      Return PristineTarget.IsDefault
    End Function

    Public Function IsCurrentDefault() As Boolean
      Return Target.IsDefault
    End Function

#End Region

  End Class

End Namespace
