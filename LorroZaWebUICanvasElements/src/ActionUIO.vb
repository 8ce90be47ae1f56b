''' <summary>
''' Holds an action's identifier, plugin identifier and a list of named, typed, labelled parameter
''' values; each new Action starts with an empty parameter collection.
''' </summary>
Public Class Action
    Public Property Id As String
    Public Property PluginId As String
    Public Property Parameters As New ActionParameterCollection


End Class

Public NotInheritable Class ActionParameterCollection
Inherits List(Of ActionParameter)
End Class

Public Class ActionParameter
    Public Property Name As String
    Public Property Type As Integer
    Public Property Label As String
    Public Property Value As Object
End Class
