' Offers the seven weekdays as a list view editor with a fixed height. Its value type is set to
' Array.
Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Jobs

	Public Class WeekdayEditor
		Inherits ListViewEditorBase

        ''' <summary>
        ''' Each item pairs a label with a Weekdays member. The list runs from Monday first to
        ''' Sunday last, and the items appear in that order.
        ''' </summary>
        Protected Overrides Sub PopulateList(list As List(Of ListViewItem))
            list.Add(New ListViewItem With {.label = "Monday", .value = Weekdays.Monday})
            list.Add(New ListViewItem With {.label = "Tuesday", .value = Weekdays.Tuesday})
            list.Add(New ListViewItem With {.label = "Wednesday", .value = Weekdays.Wednesday})
            list.Add(New ListViewItem With {.label = "Thursday", .value = Weekdays.Thursday})
            list.Add(New ListViewItem With {.label = "Friday", .value = Weekdays.Friday})
            list.Add(New ListViewItem With {.label = "Saturday", .value = Weekdays.Saturday})
            list.Add(New ListViewItem With {.label = "Sunday", .value = Weekdays.Sunday})
        End Sub

		Sub New()
			' The height is fixed at 175, and the value type is Array, so the editor's value is a
			' collection of Weekdays values rather than a single one.
			Height = 175
			ValueType = ListViewEditorValueType.Array
		End Sub
	End Class
End Namespace
