' Defines a 64-bit integer extension column stored as SQL BIGINT, whose bounds are limited to
' ±(2^53 − 1) rather than the full Long range. Text bounds go through SetConstraints into Min and
' Max, Validate enforces them inclusively, and FormatValue renders values with GetFormat.
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class Int64Column
		Inherits Formattable

		Public Overrides ReadOnly Property AbsoluteMax As IConvertible
			Get
				Return JS_NUMBER_MAX
			End Get
		End Property

		Public Overrides ReadOnly Property AbsoluteMin As IConvertible
			Get
				Return JS_NUMBER_MIN
			End Get
		End Property

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "Int64Column"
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
				val.ToInt64(Nothing).ToString(GetFormat()))
		End Function

		Public Overrides Function GetFormat() As String
			' Uses the same "n0" default as the 32-bit column, so 9007199254740991 shows as
			' 9,007,199,254,740,991 under en-US.
			Return If(IsDefaultFormat(), "n0", Format)
		End Function

		Public Overrides Function SetConstraints(ByVal min As String, ByVal max As String) As Status
			Dim min0 As Long? = Nothing
			Dim max0 As Long? = Nothing

			If String.IsNullOrWhiteSpace(min) Then
				Me.Min = Nothing
			Else
				Dim i = 0L
				' Long.TryParse accepts "9007199254740992", which then fails the AbsoluteMax test
				' and returns InvalidRangeMin. Text beyond the Long range fails parsing and
				' returns InvalidFormatMin.
				If Not Long.TryParse(min, i) Then Return Status.InvalidFormatMin
				If i < AbsoluteMin.ToInt64(Nothing) OrElse
					i > AbsoluteMax.ToInt64(Nothing) Then Return Status.InvalidRangeMin
				min0 = i
			End If

			If String.IsNullOrWhiteSpace(max) Then
				Me.Max = Nothing
			Else
				Dim i = 0L
				If Not Long.TryParse(max, i) Then Return Status.InvalidFormatMax
				If i < AbsoluteMin.ToInt64(Nothing) OrElse
					i > AbsoluteMax.ToInt64(Nothing) Then Return Status.InvalidRangeMax
				max0 = i
			End If

			If min0 IsNot Nothing AndAlso max0 IsNot Nothing AndAlso min0 > max0 Then
				Return Status.InvalidRange
			End If

			If min0 IsNot Nothing Then Me.Min = min0.Value
			If max0 IsNot Nothing Then Me.Max = max0.Value

			Return Status.OK
		End Function

		Public Overrides Sub Validate(ByVal val As IConvertible)
			' Validate does not recheck the absolute limits. A Nothing value is always accepted,
			' and any value passes while Min and Max are unset.
			Dim value As Long? = If(val Is Nothing, CType(Nothing, Long?), val.ToInt64(Nothing))

			If value IsNot Nothing Then
				Dim min0 = If(Min?.ToInt64(Nothing), CType(Nothing, Long?))
				Dim max0 = If(Max?.ToInt64(Nothing), CType(Nothing, Long?))

				' The bounds are inclusive. With Min 10, a value of 10 passes and 9 throws, with a
				' message that shows 10 in the column's format.
				If min0 IsNot Nothing AndAlso value < min0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be greater than or equal to: " & FormatValue(min0.Value))
				End If

				If max0 IsNot Nothing AndAlso value > max0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be less than or equal to: " & FormatValue(max0.Value))
				End If
			End If
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "BIGINT"
		End Function

	End Class

End Namespace
