' Holds a job's run history entries and the list of its fire times.
Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Jobs
	Public NotInheritable Class JobDataUIO

        Public Property History As List(Of JobHistoryUIO)

        Public Property FireTimes As List(Of Date)

	End Class
End Namespace
