''' <summary>
''' Result of saving a document: the document, a change flag and error messages.
''' </summary>
Public Class SaveResponse
    Public Property Document() As Document
    Public Property HasChanged() As Boolean
    Public Property HasSaveErrors() As Boolean
    Public Property SaveErrors() As List(Of String)
End Class
