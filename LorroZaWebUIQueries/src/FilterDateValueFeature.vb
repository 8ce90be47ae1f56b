''' <summary>
''' Edits a single, non-list date filter value. Load reads the stored value through a short-date
''' ("d") formatter, Save writes it back in the same format and copies Value into Verse, and
''' Validate warns when the value is not a date.
''' </summary>
<FilterSimpleEditor>
Public Class FilterDateValueFeature
    Inherits FilterValueFeature(Of DateTime)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        ' The editor applies only to non-list filters, and only when ValueTypeMatchesEffectiveType
        ' holds.
        Return Not FilterInfo.IsList AndAlso ValueTypeMatchesEffectiveType()
    End Function

    Public Overrides Sub Load()
        MyBase.Load()

        SetValue(Of String)(Target.Value, Function(o) o.ToString("d"))
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()

        ' Uses the same "d" format as Load, so the value round-trips.
        Target.Value = GetValue(Of String)(Function(o) o.ToString("d"))
        Target.Verse = If(Value Is Nothing, Nothing, Value)
    End Sub

    Public Overrides Sub Validate()
        MyBase.Validate()

        If Not IsValueOfExpectedType() Then
            Errors.AddWarning("Value", "Value must be a date.", Nothing)
        End If
    End Sub

End Class
