Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Data.Extensions
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.Rules

''' <summary>
''' Provides the base class for an exporting or importing task.
''' </summary>
Public MustInherit Class ConfigurationTask
    Inherits ServiceTask

    ' Constants
    Public Const CONFIG_EXT As String = ".vpc"
    Protected Const CONFIG_XML As String = "config.bin"
    Protected Const CONFIG_ZIP As String = "config.dat"
    Protected Shared ReadOnly VER_MIN As New Version("6.2.0.75")

    ' Fields
    Private _IsConsole As Boolean

    ' Properties
    Friend ReadOnly Property IsConsole As Boolean
        Get
            Return _IsConsole
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the ConfigurationTask class.
    ''' </summary>
    Protected Sub New(isConsole As Boolean)
        _IsConsole = isConsole
    End Sub

    ' Methods (protected)

    Protected Function GetSharedFolder() As String

        Dim sharedFolder As String = Nothing
        ' The setting is read inside its own DataSession, which is closed again before the
        ' value is checked.
        Using New DataSession()
            sharedFolder = Core.Settings.SystemSetting.GetSharedFolder()
        End Using

        ' A missing or whitespace-only folder setting is passed to FailTask instead of being
        ' used as a path.
        If String.IsNullOrWhiteSpace(sharedFolder) Then
            FailTask("Application Work Directory is not set.")
        End If
        Return sharedFolder

    End Function

    ' Methods (private)

    Private Sub References()
        Dim be As New Core.Canvas.Common.ButtonElement()
        Dim rex = New Core.Reports.ReportException(String.Empty)
    End Sub

End Class
