Namespace Canvas

    ''' <summary>
    ''' A document as one request works with it: its content (a user's draft when designing) and
    ''' the context values that the canvas's rule script gives.
    ''' </summary>
    Public NotInheritable Class CanvasState

        Public ReadOnly Property Document As CanvasDocument

        ''' <summary>
        ''' Whether the content is being designed: then each user works on a draft of their own.
        ''' </summary>
        Public ReadOnly Property IsDesign As Boolean

        Public Property Content As DocumentContent

        Public Property Context As ContextVariableMap

        Public Sub New(doc As CanvasDocument, Optional isDesign As Boolean = False)
            Me.Document = doc
            Me.IsDesign = isDesign
            Me.Content = CanvasTransient.LoadContent(Me)
            ' A copy made through the contract carries neither the document's ID nor its type.
            Me.Content.ID = doc.Id
            Me.Content.Type = doc.Type
        End Sub

        ''' <summary>
        ''' Saves the given content, to the user's draft when designing, else to the document;
        ''' True where it differs from what was stored.
        ''' </summary>
        Public Function Save(content As DocumentContent) As Boolean
            Me.Content = content
            If Me.IsDesign Then Return CanvasTransient.SaveContent(Me)
            Return Me.Document.SetContent(content)
        End Function

    End Class

End Namespace
