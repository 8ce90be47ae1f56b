Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables

''' <summary>
''' A variable of a canvas document, as the designer edits it.
''' </summary>
Public Class CanvasVariable
    Public Property Id As Guid
    Public Property Name As String
    Public Property Description As String
    Public Property Source As VariableSource
    Public Property SystemVariableId As Guid?
    Public Property SystemVariableName As String
    Public Property IsNullable As Boolean
    Public Property LocalValue As String
    Public Property Type As VariableType
    Public Property Value As Object
End Class
