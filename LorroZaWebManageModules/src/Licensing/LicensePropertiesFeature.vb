' Shows each license property as a locked string editor. OnRegisterFlexHandlers registers one
' editor per property, keyed by the property's ID. Load then fills those editors through
' Flex.SetValue using the same IDs, so the IDs must match between the two passes, and registration
' must happen before Load.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Licensing

    Public Class LicensePropertiesFeature
        Inherits Feature(Of LicenseUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Property Properties As New LicensePropertiesUIO

        Public Overrides Sub Load()
            For Each p As LicensePropertyUIO In Me.Target.Properties
                '
                ' Assign the value to the editor registered
                ' under the property's ID.
                '
                Me.Flex.SetValue(p.ID, p.Value)
            Next
        End Sub

        Public Overrides Sub OnRegisterFlexHandlers(e As RegisterFlexHandlerArgs)
            ' The counter starts at 1 and follows the list order, so the third property gets
            ' Order(3).
            Dim i As Integer = 1

            For Each p As LicensePropertyUIO In Me.Target.Properties

                ' Category and Label come straight from the property, and Lock is applied to every
                ' editor.
                e.AddEditor(Of String)(p.ID, New StringEditor, New EditorModifier() {
                    New Category(p.Category),
                    New Label(p.Name, p.Description),
                    New Order(i),
                    New Lock()
                })

                i += 1
            Next

        End Sub

    End Class

End Namespace
