' Empty base type for the constraint classes that SettingEditor(Of T) accepts.
Namespace Settings
  Public Class SettingConstraint

  End Class
End Namespace
