' Defines a DisplayedList editor built with "name" and "icon" and bound to a client script of the
' same class name.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace DocumentTypes
    Public Class RestrictAssignmentToEditor
        Inherits DisplayedList

        Public Sub New()
            MyBase.New("name", "icon")
            MyBase.Script = "LorroZa.Web.UI.FeatureSets.Editors.RestrictAssignmentToEditor"
        End Sub
    End Class
End Namespace
