' Converts the type-specific settings of extension columns to and from a loose key/value bag.
' GetProperties reads constraint, format, scale, boolean, list and reference settings, choosing
' keys by the interfaces and classes the column implements. SetProperties reads the same keys back
' through a case-insensitive wrapper, validates them, applies them to the column and throws
' ServiceException on bad input. Its return value reports whether column storage was resized, and
' the ByRef invalidate flag reports a changed format. List and view targets are only taken from
' the input when create is True.
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Server.Services
Imports LorroZa.Services.Extensions
Imports Sydatra.Server.Services

Namespace Services.Extensions
	Friend Module ColumnExtensions
		''' <summary>
		''' Copies the incoming properties into a dictionary with case-insensitive keys, so "MIN"
		''' and "min" both match.
		''' </summary>
		Private NotInheritable Class Properties
			Inherits Dictionary(Of String, Object)

			Friend Sub New(items As ColumnProperties)
				MyBase.New(items, StringComparer.OrdinalIgnoreCase)
			End Sub

			''' <summary>
			''' A missing key gives def. A present value goes through CInt, so "12" becomes 12,
			''' Nothing becomes 0 and a non-numeric string throws InvalidCastException.
			''' </summary>
			Friend Function GetInteger(key As String, Optional def As Integer = 0) As Integer
				Dim value As Object = Nothing
				If Not TryGetValue(key, value) Then Return def
				Return CInt(value)
			End Function

			Friend Function GetString(key As String) As String
				Dim value As Object = Nothing
				If Not TryGetValue(key, value) Then Return Nothing
				Return CStr(value)
			End Function
		End Class

		Friend Function GetProperties(col As ExtensionColumn) As ColumnProperties
			Dim p As New ColumnProperties

			' Bounds pass through the column's own Convert. Format and decimals are only emitted
			' for constrainable columns.
			If TypeOf col Is Constrainable Then
				Dim c As Constrainable = DirectCast(col, Constrainable)
				p("min") = c.Convert(c.Min)
				p("max") = c.Convert(c.Max)
				p("absoluteMin") = c.Convert(c.AbsoluteMin)
				p("absoluteMax") = c.Convert(c.AbsoluteMax)

				If TypeOf col Is Formattable Then p("format") = DirectCast(col, Formattable).Format
				If TypeOf col Is DecimalColumn Then
					p("decimals") = DirectCast(col, DecimalColumn).DataScale
				End If
			End If

			' This is an ElseIf chain, so a column gets the keys of the first matching type only.
			' listID and listName are Nothing when the column has no selection list.
			If TypeOf col Is BooleanColumn Then
				Dim bc As BooleanColumn = DirectCast(col, BooleanColumn)
				p("icon") = bc.Icon
				p("label") = bc.Label
			ElseIf TypeOf col Is ListColumn Then
				Dim lc As ListColumn = DirectCast(col, ListColumn)
				p("listID") = lc.SelectionList?.ID
				p("listName") = lc.SelectionList?.Name
			ElseIf TypeOf col Is ReferenceColumn Then
				Dim rc As ReferenceColumn = DirectCast(col, ReferenceColumn)
				p("viewID") = rc.View.ID
			End If

			Return p
		End Function

		Friend Function SetProperties(col As ExtensionColumn, cp As ColumnProperties, create As Boolean, Optional ByRef invalidate As Boolean = False) As Boolean
			Dim p As New Properties(cp)
			Dim resize As Boolean = False

			If TypeOf col Is Constrainable Then
				Dim c As Constrainable = DirectCast(col, Constrainable)

				Dim min As String = p.GetString("min")
				Dim max As String = p.GetString("max")
				' SetConstraints checks both bounds at once and the returned status selects the
				' error. Format and scale are applied only in the Else branch, so any constraint
				' error leaves them untouched.
				Dim stateFlag As Constrainable.Status = c.SetConstraints(min, max)
				Select Case stateFlag
					Case Constrainable.Status.InvalidFormatMin
						Throw New ServiceException(ErrorCode.InvalidParameter, "Invalid {0} format.", c.ColumnType.Name)

					Case Constrainable.Status.InvalidFormatMax
						Throw New ServiceException(ErrorCode.InvalidParameterFormat, "Invalid {0} format.", c.ColumnType.Name)

					Case Constrainable.Status.InvalidRangeMin
						Throw New ServiceException(ErrorCode.InvalidParameter, "Min must be between {0} and {1} (inclusive).", c.ToString(c.AbsoluteMin), c.ToString(c.AbsoluteMax))

					Case Constrainable.Status.InvalidRangeMax
						Throw New ServiceException(ErrorCode.InvalidParameterFormat, "Max must be between {0} and {1} (inclusive).", c.ToString(c.AbsoluteMin), c.ToString(c.AbsoluteMax))

					Case Constrainable.Status.InvalidRange
						Throw New ServiceException(ErrorCode.InvalidParameter, "Min must be less than or equal to Max.")
					Case Else
						If TypeOf col Is Formattable Then
							Dim f As Formattable = TryCast(col, Formattable)
							Dim format As String = p.GetString("format")

							If If(format?.Contains(""""), False) Then
								Throw New ServiceException(ErrorCode.InvalidCharacters, "Format may not contain double-quote ("") characters.")
							End If

							' The comparison is ordinal, and Nothing differs from an empty string,
							' so switching between the two also sets invalidate.
							If Not String.Equals(f.Format, format) Then
								f.Format = format
								invalidate = True
							End If
						End If

						If TypeOf col Is DecimalColumn Then
							Dim dc As DecimalColumn = DirectCast(col, DecimalColumn)
							' A missing "decimals" key gives 0. The scale is clamped to
							' 0..DataSize, for example DataSize 10 with decimals 12 gives 10, and
							' -3 gives 0.
							Dim scale As Integer = p.GetInteger("decimals")

							If scale < 0 Then
								scale = 0
							ElseIf scale > dc.DataSize Then
								scale = dc.DataSize
							End If

							' Only a real change calls SetSizeAndScale, and only then is resize
							' reported.
							If scale <> dc.DataScale Then
								dc.SetSizeAndScale(dc.DataSize, scale)
								resize = True
							End If
						End If
				End Select
			ElseIf TypeOf col Is BooleanColumn Then
				' Icon and label are assigned before they are checked, so when an exception is
				' thrown the column already holds the rejected values.
				Dim b As BooleanColumn = DirectCast(col, BooleanColumn)
				b.Icon = p.GetString("icon")
				b.Label = p.GetString("label")

				If b.Label Is Nothing Then
					Throw New ServiceException(ErrorCode.ParameterRequired, "Label is required.")
				ElseIf b.Label.Length > 50 Then
					Throw New ServiceException(ErrorCode.StringTooLong, "Label must be 50 characters or less.")
				End If

				If b.Icon IsNot Nothing AndAlso b.Icon.Length > 50 Then
					Throw New ServiceException(ErrorCode.ParameterTooLong, "Icon must be 50 characters or less.")
				End If
			ElseIf TypeOf col Is ListColumn Then
				' The list can only be chosen on create; on update any listID is ignored. resize
				' then takes the result of SetList.
				If create Then
					Dim lc As ListColumn = DirectCast(col, ListColumn)
					Dim id As Integer = p.GetInteger("listID")
					If id = 0 Then Throw New ServiceException(ErrorCode.SelectionRequired, "Selection List is required.")

					Dim list As SelectionList = SelectionList.Load(id)
					If list Is Nothing Then Throw New ServiceException(ErrorCode.RequestedItemMissing, "Selection List not found.")

					resize = lc.SetList(list)
				End If
			ElseIf TypeOf col Is ReferenceColumn Then
				Dim rc As ReferenceColumn = DirectCast(col, ReferenceColumn)

				Dim refView As View
				' On create the view comes from the "viewID" key and must exist; on update the
				' column's current view is used.
				If create Then
					Dim id As Integer = p.GetInteger("viewID")
					If id = 0 Then Throw New ServiceException(ErrorCode.ReferenceRequired, "View is required.")

					refView = View.Load(id)
					If refView Is Nothing Then Throw New ServiceException(ErrorCode.ReferencedItemMissing, "View not found.")
				Else
					refView = rc.View
				End If

				' Builds an editor view state for the current user on the chosen view. On create
				' it is committed to rc.View, and on update it is committed directly.
				Dim vsp As New ViewStateIDProvider With {
						.UserID = User.GetCurrentUser().ID,
						.ViewID = refView.ID,
						.IsEditor = True
					}
				Dim vs As ViewState = refView.GetState(vsp)

				If create Then
					vs.CommitTo(rc.View)
				Else
					vs.Commit()
				End If
			End If

			Return resize
		End Function
	End Module
End Namespace
