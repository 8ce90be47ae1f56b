' Defines a 32-bit integer extension column stored as SQL INT, with optional inclusive bounds
' drawn from the full Int32 range. SetConstraints parses and checks the text bounds before
' assigning Min and Max, and Validate enforces them. FormatValue renders values with thousands
' grouping unless a custom Format is set.
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class Int32Column
		Inherits Formattable

		Public Overrides ReadOnly Property AbsoluteMax As IConvertible
			Get
				Return Int32.MaxValue
			End Get
		End Property

		Public Overrides ReadOnly Property AbsoluteMin As IConvertible
			Get
				Return Int32.MinValue
			End Get
		End Property

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "Int32Column"
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)

			Format = DEFAULT_FORMAT
		End Sub

		Public Overrides Function FormatValue(ByVal val As IConvertible) As String
			Return If(val Is Nothing, String.Empty,
				val.ToInt32(Nothing).ToString(GetFormat()))
		End Function

		Public Overrides Function GetFormat() As String
			' The default "n0" groups digits and shows no decimals, so 1234567 becomes 1,234,567
			' under an en-US culture.
			Return If(IsDefaultFormat(), "n0", Format)
		End Function

		Public Overrides Function SetConstraints(ByVal min As String, ByVal max As String) As Status
			Dim min0 As Integer? = Nothing
			Dim max0 As Integer? = Nothing

			If String.IsNullOrWhiteSpace(min) Then
				Me.Min = Nothing
			Else
				Dim i = 0
				' Text outside the Int32 range, such as "3000000000", fails TryParse and returns
				' InvalidFormatMin. For this type the absolute-range test that follows therefore
				' never trips.
				If Not Integer.TryParse(min, i) Then Return Status.InvalidFormatMin
				If i < AbsoluteMin.ToInt32(Nothing) OrElse
					i > AbsoluteMax.ToInt32(Nothing) Then Return Status.InvalidRangeMin
				min0 = i
			End If

			If String.IsNullOrWhiteSpace(max) Then
				Me.Max = Nothing
			Else
				Dim i = 0
				If Not Integer.TryParse(max, i) Then Return Status.InvalidFormatMax
				If i < AbsoluteMin.ToInt32(Nothing) OrElse
					i > AbsoluteMax.ToInt32(Nothing) Then Return Status.InvalidRangeMax
				max0 = i
			End If

			' The order is checked only when both sides are present. ("10", "5") returns
			' InvalidRange before either side is assigned, while ("10", "") sets Min to 10 and
			' clears Max.
			If min0 IsNot Nothing AndAlso max0 IsNot Nothing AndAlso min0 > max0 Then
				Return Status.InvalidRange
			End If

			If min0 IsNot Nothing Then Me.Min = min0.Value
			If max0 IsNot Nothing Then Me.Max = max0.Value

			Return Status.OK
		End Function

		Public Overrides Sub Validate(ByVal val As IConvertible)
			Dim value As Integer? = If(val Is Nothing, CType(Nothing, Integer?), val.ToInt32(Nothing))

			If value IsNot Nothing Then
				' Bounds are converted at check time because Min may hold a String written through
				' MinConstraint.
				Dim min0 = If(Min?.ToInt32(Nothing), CType(Nothing, Integer?))
				Dim max0 = If(Max?.ToInt32(Nothing), CType(Nothing, Integer?))

				If min0 IsNot Nothing AndAlso value < min0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be greater than or equal to: " & FormatValue(min0.Value))
				End If

				If max0 IsNot Nothing AndAlso value > max0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be less than or equal to: " & FormatValue(max0.Value))
				End If
			End If
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "INT"
		End Function

	End Class

End Namespace
