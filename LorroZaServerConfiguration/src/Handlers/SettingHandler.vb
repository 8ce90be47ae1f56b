Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import system settings.
    ''' </summary>
    Friend NotInheritable Class SettingHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="SettingHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub Import(root As XElement)
            Dim settings = root.<settings>.<setting>
            If Not settings.Any() Then Exit Sub

            AddInfo("Importing System Settings ...")

            ' All settings share one data session.
            Using New Sydatra.Data.DataSession
                ' execute each and every useful fragment (expects a one-time execution)
                For Each s In settings
                    ImportSetting(s)
                Next
            End Using
        End Sub

        Private Sub ImportSetting(e As XElement)
            ' resolve
            Dim key = e.@id
            Dim value = GetString(e.<value>)
            ' Per-setting progress goes to the debug log only.
            If Log.IsDebugEnabled Then Log.DebugFormat("Updating System Setting: {0} ...", key)

            ' update
            Core.Settings.SystemSetting.ImportValue(key, value)
        End Sub

    End Class
End Namespace
