' Edits one custom color: its name, its light and dark color values, an HTML-allowed description,
' and an ID field that is registered by hand rather than declared as a property. Load and Save
' copy the four properties to and from the CustomColorUIO target and keep the ID in Flex under the
' "colorId" key. OnRegisterFlexHandlers adds that ID editor first in order, makes it required and
' limits it to letters, digits and hyphens.
Imports System.Web.Mvc
Imports LorroZa.Web.Resources
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Themes
<ResourceAssignment(GetType(Features), "CustomColor")>
Public Class CustomColorFeature
    Inherits Feature(Of CustomColorUIO)

    ''' <summary>
    ''' Key under which the color ID editor is registered and its value is stored in Flex. Load,
    ''' Save and OnRegisterFlexHandlers must all use this same key.
    ''' </summary>
    Private Const COLOR_ID = "colorId"

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ' Properties
    <Required()>
    <Order(2)>
    <MapErrorCodes(1)>
    <StringEditor>
    Public Property Name As String

    <Required()>
    <Order(3)>
    <ColorEditor(AllowInlineColors:=True, AllowThemeColors:=False)>
    Public Property LightValue As String

    <Required()>
    <Order(4)>
    <ColorEditor(AllowInlineColors:=True, AllowThemeColors:=False)>
    Public Property DarkValue As String

    <Order(5)>
    <MapErrorCodes(3)>
    <AllowHtml>
    <TextAreaEditor>
    Public Property Description As String

    ' Methods
    Public Overrides Sub Load()
        DarkValue = Target.DarkValue
        Description = Target.Description
        LightValue = Target.LightValue
        Name = Target.Name
        Flex.SetValue(COLOR_ID, Target.Id)
    End Sub

    Public Overrides Sub Save()
        Target.DarkValue = DarkValue
        Target.Description = Description
        Target.LightValue = LightValue
        Target.Name = Name
        Target.Id = Flex.GetValue(Of String)(COLOR_ID)
    End Sub

    Public Overrides Sub OnRegisterFlexHandlers(e As RegisterFlexHandlerArgs)
        Dim hint As String = "The unique ID of the custom color."
        ' New colors get the uniqueness and character rules in the hint. Existing colors show the
        ' ID with the "veldemex-custom-" prefix instead.
        If IsCreateRequired() Then
            hint &= " Must be unique across all custom colors. Value may contain only letter, number, and hyphen characters."
        Else
            hint = $"<div style=""color: var(--veldemex-system-orange);"">veldemex-custom-{Target.Id}</div>" & hint
        End If
        ' The pattern ^[A-Za-z0-9\-]+$ requires at least one character, so "brand-blue-2" passes
        ' while "brand_blue" and an empty value fail.
        e.AddEditor(Of String)(COLOR_ID, New StringEditor(), New Order(1), New Category("General"), New Label("Color ID", hint), New Required(), New RegularExpression("^[A-Za-z0-9\-]+$") With {.ErrorMessage = "Color ID may only contain letters, numbers, and hyphens."}, New Lock("IsCreateRequired", False))
    End Sub

End Class
End Namespace
