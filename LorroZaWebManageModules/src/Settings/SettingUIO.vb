Namespace Settings
  ''' <summary>
  ''' A setting as its editors see it: SettingArbiter fills it from the SettingDTO and saves
  ''' StringValue back; each kind of setting derives its own UIO with a typed Value.
  ''' </summary>
  Public Class SettingUIO
    Public Property Id As String
    Public Property Name As String
    Public Property Description As String
    Public Property StringValue As String
    Public Property IsCached As Boolean
    Public Property IsRestricted As Boolean
    ''' <summary>
    ''' The editor's JSON (an ISettingEditor), with its constraints.
    ''' </summary>
    Public Property UiSettings As String
  End Class
End Namespace
