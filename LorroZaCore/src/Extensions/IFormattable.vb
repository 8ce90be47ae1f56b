' Pairs a settable Format string with methods that apply and report it.
Namespace Extensions
Public Interface IFormattable
	Function FormatValue(val As IConvertible) As String
	Function GetFormat() As String
	Property Format As String
End Interface
End Namespace
