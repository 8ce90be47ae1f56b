' Lists the column's sources as Forms for a script-driven found-in editor, filled when the feature
' loads.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Charts
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.FoundInEditor")>
    Public Class FieldFoundInFeature
        Inherits FieldFeatureBase(Of Field)

#Region " Public Properties "

        Public Property Forms As New List(Of String)

#End Region

#Region " Constructors "

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Overriden Methods "

        Public Overrides Sub Load()
            MyBase.Load()

            ' Without column metadata Forms stays empty; entries are appended, so a repeated Load
            ' adds the sources again.
            If Column IsNot Nothing Then
                For Each src In Column.Sources
                    Forms.Add(src)
                Next
            End If
        End Sub

#End Region

    End Class
End Namespace
