' Edits one selection-list item's label, value, custom ID, icon and disabled flag, copying each
' directly from the item on load and back on save. Label and value are required. Each field's
' attributes set its editor, its display order and limits, such as 100 characters for the label
' and 250 for the value.
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Extensions

    <ResourceAssignment(GetType(Features), "ListItem")>
    Public Class SelectionListItemGeneralFeature
        Inherits Feature(Of SelectionListItemUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        <Order(1), Required(), MapErrorCodes(7, 3), StringEditor(Max:=100)>
        Public Property Label As String

        <Order(2), Required(), MapErrorCodes(9, 4), StringEditor(Max:=250)>
        Public Property Value As String

        <Order(3), CustomId(), MapErrorCodes(0, 1), StringEditor(Max:=50)>
        Public Property CustomID As String

        <Order(4), MapErrorCodes(2), IconEditor()>
        Public Property Icon As String

        <Order(5), BooleanEditor()>
        Public Property IsDisabled As Boolean


        Public Overrides Sub Load()
            Label = Target.Label
            CustomID = Target.CustomID
            Value = Target.Value
            Icon = Target.Icon
            IsDisabled = Target.IsDisabled
        End Sub

        ''' <summary>
        ''' Save leaves ID and ListID alone, so the parent list assigned when the item was generated
        ''' is kept.
        ''' </summary>
        Public Overrides Sub Save()
            Target.Label = Label
            Target.CustomID = CustomID
            Target.Value = Value
            Target.Icon = Icon
            Target.IsDisabled = IsDisabled
        End Sub

    End Class


End Namespace
