' Configures the client-side schedule editor. Its only public constructor requires the expressions
' property name and stores it camel-cased.
Imports Sydatra.Client.Extensions
Imports LorroZa.Web.UI.FeatureSets

Namespace Jobs
	Public Class ScheduleEditor
		Inherits MicroEditor

		Private Sub New()
			MyBase.New()
			Script = "PDJS.Manage.Jobs.ScheduleEditor"
		End Sub

        Public Sub New(ByVal expressionsProperty As String)
            Me.New()
            Me.expressionsProperty = expressionsProperty.CamelCase()
        End Sub

		Public Property expressionsProperty As String

	End Class
End Namespace
