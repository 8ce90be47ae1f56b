' Adds a display format to constrainable columns. Subclasses implement FormatValue and GetFormat,
' and ToString(val) routes through FormatValue, so a Nothing value renders as an empty string
' instead of Nothing.
Imports Sydatra.Data.Audit

Namespace Extensions

	Public MustInherit Class Formattable
		Inherits Constrainable

		Protected Const DEFAULT_FORMAT = "g"

		Private _format As String

		Public MustOverride Function FormatValue(ByVal val As IConvertible) As String
		Public MustOverride Function GetFormat() As String

		<Auditable()> _
		Public Overridable Property Format As String
			Get
				' Blank or whitespace text is turned into Nothing on both read and write, so
				' callers never see an empty Format.
				Return If(String.IsNullOrWhiteSpace(_format),
					Nothing, _format)
			End Get
			Set(ByVal value As String)
				_format = If(String.IsNullOrWhiteSpace(value),
					Nothing, value)
			End Set
		End Property

		Protected Sub New()
		End Sub

		Protected Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overrides Function ToString(ByVal val As IConvertible) As String
			Return FormatValue(val)
		End Function

		Protected Overridable Function IsDefaultFormat() As Boolean
			Return String.IsNullOrWhiteSpace(Format) OrElse
				Format.Equals(DEFAULT_FORMAT)
		End Function

	End Class

End Namespace
