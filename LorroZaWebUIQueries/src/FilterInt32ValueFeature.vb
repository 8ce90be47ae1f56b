''' <summary>
''' Edits a single, non-list Int32 filter value, copying Target.Value in on Load and back out on
''' Save. Validate warns with the Int32 range when the value is not an integer.
''' </summary>
<FilterSimpleEditor>
Public Class FilterInt32ValueFeature
    Inherits FilterValueFeature(Of Int32)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Private ReadOnly Property Min As String
        Get
            ' The "n" format is culture-dependent and adds default decimals, so en-US gives
            ' "-2,147,483,648.00".
            Return Int32.MinValue.ToString("n")
        End Get
    End Property

    Private ReadOnly Property Max As String
        Get
            Return Int32.MaxValue.ToString("n")
        End Get
    End Property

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
            Errors.AddWarning("Value", $"Value must be an integer between {Min} and {Max}.", Nothing)
        End If
    End Sub

End Class
