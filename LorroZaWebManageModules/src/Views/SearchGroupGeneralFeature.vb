' Edits only a search group's Name, copying it from the target in Load and back in Save. The
' attributes make it the first field, required, with at most 250 characters.
Imports LorroZa.Web.UI.FeatureSets
Imports System.ComponentModel.DataAnnotations

Namespace Views
<ResourceResolvers.ResourceAssignment(GetType(LorroZa.Web.Resources.Features), "SearchGroup")>
Public Class SearchGroupGeneralFeature
    Inherits Feature(Of SearchGroupUIO)

    Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.Required>
    <Editors.StringEditor(Max:=250)>
    <Editors.Modifiers.MapErrorCodes(3)>
    Public Property Name As String

    Public Overrides Sub Load()
        Name = Target.Name
    End Sub

    Public Overrides Sub Save()
        Target.Name = Name
    End Sub

End Class
End Namespace
