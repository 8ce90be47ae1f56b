''' <summary>
''' Handles a plain text filter value: it loads only for non-list filters whose value type matches
''' the effective type, passes the stored target value through SetValue on Load and GetValue on
''' Save, and warns on text over 99 characters.
''' </summary>
<FilterSimpleEditor>
Public Class FilterStringValueFeature
    Inherits FilterValueFeature(Of String)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        ' Requiring Not IsList means this and FilterListValueFeature, which needs IsList, never
        ' both meet their load conditions for one filter.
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

        ' A null value passes. A 99-character text passes and a 100-character text gets the
        ' warning.
        If (Value IsNot Nothing) AndAlso (Value.Length > 99) Then
            Errors.AddWarning("Value", "Value must be less than 100 characters.", Nothing)
        End If
    End Sub

End Class
