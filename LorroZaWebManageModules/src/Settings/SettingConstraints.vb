Namespace Settings
  ''' <summary>
  ''' The range a whole-number setting must stay in; a bound left out of the JSON does not apply.
  ''' </summary>
  Public Class IntegerSettingConstraint
    Inherits SettingConstraint

    Public Property Min As Integer?
    Public Property Max As Integer?

    Public Function IsWithinRange(value As Integer) As Boolean
      Return (Not Min.HasValue OrElse value >= Min.Value) AndAlso (Not Max.HasValue OrElse value <= Max.Value)
    End Function
  End Class

  ''' <summary>
  ''' The longest text a string setting may hold; left out of the JSON, any length passes.
  ''' </summary>
  Public Class StringSettingConstraint
    Inherits SettingConstraint

    Public Property Max As Integer?

    Public Function IsWithinRange(value As String) As Boolean
      Return Not Max.HasValue OrElse If(value, String.Empty).Length <= Max.Value
    End Function
  End Class
End Namespace
