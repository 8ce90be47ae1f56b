''' <summary>
''' Plain holder of two string properties, Value and Type, with no behavior.
''' </summary>
Public Class InputCollectionItem
    Public Property Value As String
    Public Property Type As String
End Class
