Imports Sydatra.Core.Internals

Namespace Canvas

    ''' <summary>
    ''' A designer's open session on a canvas document: the destroyable elements created while designing it, kept
    ''' until the design is saved or closed, when they go (ElementService, CanvasService).
    ''' </summary>
    Public Class CanvasSession
        Inherits AuditInfoBase(Of CanvasSession, Guid)

        Public Overridable Property DocumentID As Guid

        Private _elements As New Dictionary(Of Guid, Element)

        Public Overridable ReadOnly Property Elements As Dictionary(Of Guid, Element)
            Get
                Return _elements
            End Get
        End Property

        ''' <summary>
        ''' The elements as stored: reading serializes Elements, writing parses the XML into Elements.
        ''' </summary>
        Protected Overridable Property ElementsXML As String
            Get
                Return ContractSerializer.ToXML(_elements.Values.ToList(), False)
            End Get
            Set(value As String)
                _elements = New Dictionary(Of Guid, Element)
                If String.IsNullOrWhiteSpace(value) Then Return
                For Each e In ContractSerializer.FromXML(Of List(Of Element))(value)
                    _elements(e.ID) = e
                Next
            End Set
        End Property

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(sessionID As Guid, documentID As Guid)
            MyBase.New()
            Me.Id = sessionID
            Me.DocumentID = documentID
        End Sub

        ''' <summary>
        ''' Ends the sessions that a designer left open before the server started: their elements are destroyed
        ''' and the sessions deleted, as closing the designer does.
        ''' </summary>
        Public Shared Sub Purge()
            For Each sess In GetQuery("CanvasSession.List").List(Of CanvasSession)()
                For Each e In sess.Elements.Values
                    If e.IsDestroyable Then e.Destroy()
                Next
                sess.Delete()
            Next
        End Sub

    End Class

End Namespace
