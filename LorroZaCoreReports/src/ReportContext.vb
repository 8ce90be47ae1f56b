''' <summary>
''' Holds the entity and row identifiers that a report query or data tag is run against; an entity
''' ID of 0 is stored as Nothing.
''' </summary>
Friend Class ReportContext

	Friend ReadOnly Property EntID As Integer?

	Friend ReadOnly Property RowID As Integer

	Friend Property RowCount As Long

	Friend Property RowTotal As Long

	Friend Property MaxRows As Integer

	Friend Sub New(entID As Integer?, Optional rowID As Integer = 0)
		If entID.HasValue AndAlso entID.Value = 0 Then
			entID = Nothing
		End If

		Me.EntID = entID

		Me.RowID = rowID
	End Sub

End Class
