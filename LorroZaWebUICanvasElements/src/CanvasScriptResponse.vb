' Carries a script's outcome as separate lists of alert and error strings, with Has flags that are
' set on their own rather than derived from the lists, plus a converter that writes dates as
' month/day/year.
Imports Newtonsoft.Json.Converters

Public Class ScriptResponse
    Public Sub New()
    End Sub

    Public Property ScriptAlerts As ScriptAlerts
    Public Property ScriptErrors As ScriptErrors
    Public Property HasScriptAlerts As Boolean
    Public Property HasScriptErrors As Boolean


End Class


Public NotInheritable Class ScriptAlerts
    Inherits List(Of String)
End Class

Public NotInheritable Class ScriptErrors
    Inherits List(Of String)
End Class

Friend Class JsonDateTimeFormat
    Inherits IsoDateTimeConverter

    Public Sub New()
        Me.DateTimeFormat = "MM/dd/yyyy"
    End Sub
End Class
