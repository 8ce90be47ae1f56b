' Defines a decimal extension column whose SQL type is DECIMAL(DataSize, DataScale) and whose
' bounds are limited to ±(2^53 − 1). SetConstraints parses the bounds and Validate enforces them.
' Display goes through GetFormat, which by default builds a number pattern from DataScale. Changes
' to precision go through SetSizeAndScale, which also alters the stored column.
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class DecimalColumn
		Inherits Formattable

		''' <summary>
		''' Together the defaults give DECIMAL(28,2) and a default display pattern of "n2".
		''' </summary>
		Public Const DEFAULT_SIZE As Integer = 28
		Public Const DEFAULT_SCALE As Integer = 2

		Private _dataSize As Integer = DEFAULT_SIZE
		Private _dataScale As Integer = DEFAULT_SCALE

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
				Return "DecimalColumn"
			End Get
		End Property

		<Auditable()> _
		Public Overridable Property DataSize As Integer
			Get
				Return _dataSize
			End Get
			Protected Set(ByVal value As Integer)
				_dataSize = value
			End Set
		End Property

		<Auditable()> _
		Public Overridable Property DataScale As Integer
			Get
				Return _dataScale
			End Get
			Protected Set(ByVal value As Integer)
				_dataScale = value
			End Set
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)

			' DEFAULT_FORMAT is "g", which IsDefaultFormat treats as the default, so GetFormat
			' still yields the scale-based pattern rather than "g".
			Format = DEFAULT_FORMAT
		End Sub

		Public Overrides Function FormatValue(ByVal val As IConvertible) As String
			Return If(val Is Nothing, String.Empty,
				val.ToDecimal(Nothing).ToString(GetFormat()))
		End Function

		Public Overrides Function GetFormat() As String
			' With DataScale 2, the value 1234.5 shows as 1,234.50 under an en-US culture. A
			' custom Format is used as is and ignores DataScale.
			Return If(IsDefaultFormat(), String.Format("n{0}", DataScale), Format)
		End Function

		Public Overrides Function SetConstraints(ByVal min As String, ByVal max As String) As Status
			Dim min0 As Decimal? = Nothing
			Dim max0 As Decimal? = Nothing

			If String.IsNullOrWhiteSpace(min) Then
				Me.Min = Nothing
			Else
				Dim d As Decimal
				' Decimal.TryParse uses the current culture. Text such as "9007199254740992"
				' parses but exceeds AbsoluteMax, which gives InvalidRangeMin rather than
				' InvalidFormatMin.
				If Not Decimal.TryParse(min, d) Then Return Status.InvalidFormatMin
				If d < AbsoluteMin.ToDecimal(Nothing) OrElse
					d > AbsoluteMax.ToDecimal(Nothing) Then Return Status.InvalidRangeMin
				min0 = d
			End If

			If String.IsNullOrWhiteSpace(max) Then
				Me.Max = Nothing
			Else
				Dim d As Decimal
				If Not Decimal.TryParse(max, d) Then Return Status.InvalidFormatMax
				If d < AbsoluteMin.ToDecimal(Nothing) OrElse
					d > AbsoluteMax.ToDecimal(Nothing) Then Return Status.InvalidRangeMax
				max0 = d
			End If

			If min0 IsNot Nothing AndAlso max0 IsNot Nothing AndAlso min0 > max0 Then
				Return Status.InvalidRange
			End If

			If min0 IsNot Nothing Then Me.Min = min0.Value
			If max0 IsNot Nothing Then Me.Max = max0.Value

			Return Status.OK
		End Function

		Public Overrides Sub Validate(ByVal val As IConvertible)
			Dim value As Decimal? = If(val Is Nothing, CType(Nothing, Decimal?), val.ToDecimal(Nothing))

			If value IsNot Nothing Then
				' ToDecimal parses a Min that was stored as a string through MinConstraint. A
				' Nothing bound leaves that side open.
				Dim min0 = If(Min?.ToDecimal(Nothing), CType(Nothing, Decimal?))
				Dim max0 = If(Max?.ToDecimal(Nothing), CType(Nothing, Decimal?))

				If min0 IsNot Nothing AndAlso value < min0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be greater than or equal to: " & FormatValue(min0.Value))
				End If

				If max0 IsNot Nothing AndAlso value > max0 Then
					Throw New ArgumentOutOfRangeException("val", "Must be less than or equal to: " & FormatValue(max0.Value))
				End If
			End If
		End Sub

		''' <summary>
		''' Both properties are assigned before AlterColumn, so it runs once and GetColumnSQL
		''' already returns the new DECIMAL pair.
		''' </summary>
		Public Overridable Sub SetSizeAndScale(ByVal dataSize As Integer, ByVal dataScale As Integer)
			Me.DataSize = dataSize
			Me.DataScale = dataScale
			AlterColumn()
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return String.Format("DECIMAL({0},{1})", DataSize, DataScale)
		End Function

	End Class

End Namespace
