Namespace Settings

    ''' <summary>
    ''' Represents an EmailSetting.
    ''' </summary>
    Public Class EmailSettingUIO
        Inherits SettingUIO

        ''' <summary>
        ''' Gets or sets the value of the Setting.
        ''' </summary>
        Public Property Value As String

    End Class
End Namespace
