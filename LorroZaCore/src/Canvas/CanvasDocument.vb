Imports NHibernate.Transform
Imports LorroZa.Services.Canvas

Namespace Canvas

    ''' <summary>
    ''' A stored canvas: its content (elements, variables and script) kept as XML, the kind of
    ''' canvas it is and, for list canvases, the extension it shows.
    ''' </summary>
    Public Class CanvasDocument
        Inherits AuditInfoBase(Of CanvasDocument, Guid)

#Region " Properties "

        Public Overridable Property [Type] As CanvasType

        ''' <summary>
        ''' System documents belong to an owner (an entity type, a document type...) and go with it.
        ''' </summary>
        Public Overridable Property IsSystem As Boolean

        Public Overridable Property ExtensionID As Integer?

        ''' <summary>
        ''' What the content refers to (scripts, reports, system variables), for the reference
        ''' caches; set from the content whenever it is saved.
        ''' </summary>
        Protected Overridable Property References As String

        Private _content As DocumentContent

        ''' <summary>
        ''' The content, with the document's ID and type set on it.
        ''' </summary>
        Public Overridable ReadOnly Property Content As DocumentContent
            Get
                If _content Is Nothing Then _content = New DocumentContent
                _content.ID = Me.Id
                _content.Type = Me.Type
                Return _content
            End Get
        End Property

        ''' <summary>
        ''' The content as stored: reading serializes Content, writing parses the XML into Content.
        ''' </summary>
        Public Overridable Property ContentXML As String
            Get
                Return DocumentContent.ToXML(Me.Content)
            End Get
            Protected Set(value As String)
                _content = DocumentContent.FromXML(value)
            End Set
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(type As CanvasType, Optional isSystem As Boolean = False)
            MyBase.New()
            Me.Id = Guid.NewGuid()
            Me.Type = type
            Me.IsSystem = isSystem
            ' A new document's empty content carries its hash, so its form is submitted before it is designed.
            Me.Content.UpdateHash()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Takes the given content as the document's own, with its hash and references renewed;
        ''' True where the stored XML changes.
        ''' </summary>
        Public Overridable Function SetContent(content As DocumentContent) As Boolean
            Dim before As String = Me.ContentXML
            _content = content
            content.ID = Me.Id
            content.Type = Me.Type
            content.UpdateHash()
            Me.References = content.GetReferences()
            Return Not String.Equals(before, Me.ContentXML)
        End Function

        ''' <summary>
        ''' Takes content from XML made elsewhere (an import or a copy): its elements get new IDs.
        ''' </summary>
        Public Overridable Sub ImportContent(xml As String)
            Dim content As DocumentContent = DocumentContent.FromXML(xml)
            content.NewIDs()
            SetContent(content)
        End Sub

        ''' <summary>
        ''' Destroys the instances of the document's elements, then deletes the document.
        ''' </summary>
        Public Overridable Sub Destroy()
            For Each e As Element In Me.Content.GetDestroyableElements().ToList()
                e.Destroy()
            Next
            Me.Delete()
        End Sub

        ''' <summary>
        ''' Where the document is designed: its entity type and folder, document type or extension.
        ''' </summary>
        Public Overridable Function GetDesigner() As DesignerDTO
            Return GetDesigner(Me.Id)
        End Function

#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' The hash of the stored content, Nothing where there is no such document.
        ''' </summary>
        Public Shared Function GetHash(id As Guid) As String
            Return Load(id)?.Content.Hash
        End Function

        Public Shared Function GetDesigner(id As Guid) As DesignerDTO
            Return GetQuery("CanvasDocument.GetDesigner") _
                .SetGuid("id", id) _
                .SetResultTransformer(Transformers.AliasToBean(Of DesignerDTO)()) _
                .UniqueResult(Of DesignerDTO)()
        End Function

#End Region

    End Class

End Namespace
