' Exposes a chart field's column name as a locked string editor value, copied from the target
' Field when the feature loads.
Imports Newtonsoft.Json
Imports LorroZa.Services
Imports Sydatra.Services
Imports LorroZa.Services.Queries

Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts
    <MacroEditor()>
    <ResourceAssignment(GetType(CanvasRx), "ChartField")>
    Public Class FieldFeature
        Inherits FieldFeatureBase(Of Field)

#Region " Public Properties "

        <Lock()>
        <StringEditor()>
        Public Property ColumnName As String


#End Region

#Region " Constructors "

        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)
        End Sub

#End Region

#Region " Feature Implementation "

        ''' <summary>
        ''' Only copies from Target; this class has no Save override, so nothing here writes an
        ''' edited ColumnName back to the field.
        ''' </summary>
        Public Overrides Sub Load()

            ColumnName = Target.ColumnName

        End Sub


#End Region

    End Class

End Namespace
