' Setting data class that adds a string Value for markup settings.
Namespace Settings
  Public Class MarkupSettingUIO
      Inherits SettingUIO

      Public Property Value As String

  End Class
End Namespace
