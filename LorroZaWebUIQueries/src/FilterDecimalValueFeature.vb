''' <summary>
''' Edits a single, non-list decimal filter value, copying Target.Value in on Load and back out on
''' Save. Validate warns when the entered value is not a decimal.
''' </summary>
<FilterSimpleEditor>
Public Class FilterDecimalValueFeature
    Inherits FilterValueFeature(Of Decimal)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        ' List filters go to FilterListValueFeature instead.
        Return Not FilterInfo.IsList AndAlso ValueTypeMatchesEffectiveType()
    End Function

    Public Overrides Sub Load()
        MyBase.Load()

        SetValue(Target.Value)
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()
        Target.Value = GetValue()
    End Sub

    Public Overrides Sub Validate()
        MyBase.Validate()

        If Not IsValueOfExpectedType() Then
            Errors.AddWarning("Value", "Value must be a decimal.", Nothing)
        End If
    End Sub

End Class
