Namespace Settings

    ''' <summary>
    ''' Represent the HomePage UIO
    ''' </summary>
    Public Class HomePageSettingUIO
        Inherits SettingUIO

        ''' <summary>
        ''' Gets or sets the value of the setting.
        ''' </summary>
        Public Property Value As String

    End Class
End Namespace
