' Contract for a setting editor, made of five read-write string properties that include height and
' width.
Namespace Settings
	Public Interface ISettingEditor
		Property Arbiter() As String
		Property Model() As String
		Property Layout() As String
		Property Height() As String
		Property Width() As String
	End Interface
End Namespace
