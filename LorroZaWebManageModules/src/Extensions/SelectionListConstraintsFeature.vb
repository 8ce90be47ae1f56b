' Adds a required decimal-places field to the selection list editor, copying it to and from the
' list on load and save. The field is shown only when the list's data type is Decimal.
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Extensions

    <ResourceAssignment(GetType(Features), "ListConstraints")>
    Public Class SelectionListConstraintsFeature
        Inherits Feature(Of SelectionListUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        ''' <summary>
        ''' Nullable to match the list's DecimalPlaces, so an unset value on the list loads as empty
        ''' rather than 0.
        ''' </summary>
        <Order(1), Required(), IntegerEditor()>
        Public Property DecimalPlaces As Integer?


        Public Overrides Sub Load()
            DecimalPlaces = Target.DecimalPlaces
        End Sub

        Public Overrides Sub Save()
            Target.DecimalPlaces = DecimalPlaces
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.DataType = ListDataType.Decimal
        End Function


    End Class


End Namespace
