' Holds the shared minimum and maximum bound state for extension columns whose values can be
' range-checked. Each subclass supplies AbsoluteMin and AbsoluteMax, parses text bounds in
' SetConstraints and reports the result as a Status, and enforces the stored bounds by throwing
' from Validate. Min and Max hold the bounds as IConvertible, and the audited MinConstraint and
' MaxConstraint expose the same values as text.
Imports Sydatra.Data.Audit

Namespace Extensions

	Public MustInherit Class Constrainable
		Inherits ExtensionColumn

		Public Enum Status As Integer
			OK
			InvalidFormatMin
			InvalidFormatMax
			InvalidRangeMin
			InvalidRangeMax
			InvalidRange
		End Enum

		''' <summary>
		''' This is 2^53 − 1, the largest integer a double represents exactly. It serves as the
		''' absolute limit of the Int64 and Decimal columns.
		''' </summary>
		Public Const JS_NUMBER_MAX As Long = 9007199254740991L
		Public Const JS_NUMBER_MIN As Long = -9007199254740991L

		Public MustOverride ReadOnly Property AbsoluteMin As IConvertible
		Public MustOverride ReadOnly Property AbsoluteMax As IConvertible
		Public MustOverride Function SetConstraints(ByVal min As String, ByVal max As String) As Status
		Public MustOverride Sub Validate(ByVal val As IConvertible)

		Private _Min As IConvertible
		Private _Max As IConvertible

		Public Overridable Property Min As IConvertible
			Get
				Return _Min
			End Get
			Set(ByVal value As IConvertible)
				_Min = value
			End Set
		End Property

		Public Overridable Property Max As IConvertible
			Get
				Return _Max
			End Get
			Set(ByVal value As IConvertible)
				_Max = value
			End Set
		End Property

		<Auditable()> _
		Protected Overridable Property MinConstraint As String
			Get
				Return Min?.ToString(Nothing)
			End Get
			Set(ByVal value As String)
				' Stores the string itself, so Min becomes a String. Subclasses convert it with
				' ToInt32, ToDateTime and so on each time they validate.
				Min = value
			End Set
		End Property

		<Auditable()> _
		Protected Overridable Property MaxConstraint As String
			Get
				Return Max?.ToString(Nothing)
			End Get
			Set(ByVal value As String)
				Max = value
			End Set
		End Property

		Protected Sub New()
		End Sub

		Protected Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overridable Function Convert(ByVal val As IConvertible) As String
			Return If(val Is Nothing, Nothing, val.ToString(Nothing))
		End Function

		Public Overridable Overloads Function ToString(ByVal val As IConvertible) As String
			Return If(val Is Nothing, Nothing, val.ToString(Nothing))
		End Function

	End Class

End Namespace
