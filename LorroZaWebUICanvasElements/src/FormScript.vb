''' <summary>
''' Holds one button's script reference, its event name and a string-keyed bag of context values.
''' </summary>
Public Class FormScript
	Public Property ScriptId As Guid?
	Public Property ScriptName As String
	Public Property DefaultScriptName As String
	Public Property EventName As String
	Public Property Context As New FormContextValues
End Class

Public Class FormContextValues
	Inherits Dictionary(Of String, Object)

End Class
