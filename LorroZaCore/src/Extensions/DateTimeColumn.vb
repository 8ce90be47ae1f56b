' Defines a date/time extension column stored as SQL DATETIME, bounded by the SqlDateTime range,
' with values shown through a date format string. SetConstraints turns text bounds into Min and
' Max, Validate checks values against them, and FormatValue renders both values and the bound in
' error messages using GetFormat.
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class DateTimeColumn
		Inherits Formattable

		''' <summary>
		''' The short date pattern is both the initial Format set by the constructor and the pattern
		''' GetFormat falls back to, so a blank Format and "d" render alike.
		''' </summary>
		Private Const DEFAULT_DATE_FORMAT = "d"

		Public Overrides ReadOnly Property AbsoluteMax As IConvertible
			Get
				Return System.Data.SqlTypes.SqlDateTime.MaxValue.Value
			End Get
		End Property

		Public Overrides ReadOnly Property AbsoluteMin As IConvertible
			Get
				Return System.Data.SqlTypes.SqlDateTime.MinValue.Value
			End Get
		End Property

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "DateTimeColumn"
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)

			Format = DEFAULT_DATE_FORMAT
		End Sub

		Public Overrides Function FormatValue(ByVal val As IConvertible) As String
			Return If(val Is Nothing, String.Empty,
				val.ToDateTime(Nothing).ToString(GetFormat()))
		End Function

		Public Overrides Function GetFormat() As String
			Return If(IsDefaultFormat(), DEFAULT_DATE_FORMAT, Format)
		End Function

		''' <summary>
		''' Parses each bound with DateTime.TryParse under the current culture. A blank bound clears
		''' that side, and a date that parses but is earlier than SqlDateTime.MinValue returns
		''' InvalidRangeMin. Min and Max are assigned only after both sides and their order pass.
		''' </summary>
		Public Overrides Function SetConstraints(ByVal min As String, ByVal max As String) As Status
			Dim min0 As DateTime? = Nothing
			Dim max0 As DateTime? = Nothing

			If String.IsNullOrWhiteSpace(min) Then
				Me.Min = Nothing
			Else
				Dim d As DateTime
				If Not DateTime.TryParse(min, d) Then Return Status.InvalidFormatMin
				If d < AbsoluteMin.ToDateTime(Nothing) OrElse
					d > AbsoluteMax.ToDateTime(Nothing) Then Return Status.InvalidRangeMin
				min0 = d
			End If

			If String.IsNullOrWhiteSpace(max) Then
				Me.Max = Nothing
			Else
				Dim d As DateTime
				If Not DateTime.TryParse(max, d) Then Return Status.InvalidFormatMax
				If d < AbsoluteMin.ToDateTime(Nothing) OrElse
					d > AbsoluteMax.ToDateTime(Nothing) Then Return Status.InvalidRangeMax
				max0 = d
			End If

			' A min later than the max, even by one tick, returns InvalidRange. Equal bounds are
			' accepted.
			If min0 IsNot Nothing AndAlso max0 IsNot Nothing AndAlso min0 > max0 Then
				Return Status.InvalidRange
			End If

			If min0 IsNot Nothing Then Me.Min = min0.Value
			If max0 IsNot Nothing Then Me.Max = max0.Value

			Return Status.OK
		End Function

		''' <summary>
		''' A Nothing value passes. Otherwise the bounds are inclusive, and the thrown message shows
		''' the violated bound through FormatValue in the column's date pattern.
		''' </summary>
		Public Overrides Sub Validate(ByVal val As IConvertible)
			Dim value As DateTime? = If(val Is Nothing, CType(Nothing, DateTime?), val.ToDateTime(Nothing))

			If value IsNot Nothing Then
				Dim min0 = If(Min?.ToDateTime(Nothing), CType(Nothing, DateTime?))
				Dim max0 = If(Max?.ToDateTime(Nothing), CType(Nothing, DateTime?))

				If min0 IsNot Nothing AndAlso value < min0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be greater than or equal to: " & FormatValue(min0.Value))
				End If

				If max0 IsNot Nothing AndAlso value > max0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be less than or equal to: " & FormatValue(max0.Value))
				End If
			End If
		End Sub

		''' <summary>
		''' Overrides the base test because the date default is "d", not "g". As a result, a Format
		''' of "g" is used here as a general date-time pattern.
		''' </summary>
		Protected Overrides Function IsDefaultFormat() As Boolean
			Return String.IsNullOrWhiteSpace(Format) OrElse
				Format.Equals(DEFAULT_DATE_FORMAT)
		End Function

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "DATETIME"
		End Function

	End Class

End Namespace
