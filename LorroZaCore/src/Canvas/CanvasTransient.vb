#Region " Imports "

Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Security

#End Region

Namespace Canvas

    ''' <summary>
    ''' Per-user draft of a canvas document's content, kept apart from the saved document and found
    ''' by document and current user.
    ''' </summary>
    Friend Class CanvasTransient
        Inherits AuditInfoBase(Of CanvasTransient, Guid)

#Region " Properties "

        Protected Overridable Property Document As CanvasDocument
        Protected Overridable Property Owner As User
        Protected Overridable Property Content As DocumentContent

        ''' <summary>
        ''' The content is stored as XML: reading serializes Content and writing parses the XML back
        ''' into Content.
        ''' </summary>
        Protected Overridable Property ContentXML As String
            Get
                Return DocumentContent.ToXML(Content)
            End Get
            Set(value As String)
                Content = DocumentContent.FromXML(value)
            End Set
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Private Sub New(doc As CanvasDocument, xml As String)
            MyBase.New()
            Document = doc
            ContentXML = xml
            ' Owner is the user current at construction, which is the same user Load later queries
            ' by.
            Owner = User.GetCurrentUser()
        End Sub

#End Region

#Region " Public Methods "

        Friend Shared Function LoadContent(state As CanvasState) As DocumentContent
            ' Attempts to load and return transient content for the document.
            ' Returns the persisted document content if none found.

            ' Transient design is only applicable when loading for manipulation, hence state.IsDesign...
            If state.IsDesign Then
                Dim ct As CanvasTransient = Load(state)
                ' A clone is returned so edits by the caller do not change the loaded draft.
                If ct IsNot Nothing Then Return ct.Content.Clone()
            End If

            ' No transient designs exist or manipulation is not permitted...
            Return state.Document.Content.Clone()

        End Function

        Friend Shared Function SaveContent(state As CanvasState) As Boolean
            Dim hasChanges As Boolean = False

            ' If the state allows modifications to the document content, this will retrieve or create
            ' a transient design version associated with the current user for the selected document.

            If state.IsDesign Then

                ' Transient design is only applicable when saving from manipulation, hence state.IsDesign...
                Dim xml As String = DocumentContent.ToXML(state.Content)
                Dim ct As CanvasTransient = Load(state)

                If ct IsNot Nothing Then

                    ' Transient record exists...
                    If xml <> ct.ContentXML Then
                        ct.ContentXML = xml
                        hasChanges = True
                    End If

                ElseIf xml <> state.Document.ContentXML Then

                    ' New transient record...
                    ct = New CanvasTransient(state.Document, xml)
                    ct.Persist()
                    hasChanges = True

                End If

            End If

            ' True only when a draft was created or its XML changed; false whenever the state is
            ' not design.
            Return hasChanges
        End Function

#End Region

#Region " Private Methods "

        Private Shared Function Load(state As CanvasState) As CanvasTransient
            With CurrentSession.GetQuery("CanvasTransient.Load")
                .SetGuid("doc", state.Document.Id)
                .SetInt32("usr", User.GetCurrentUser().Id)
                ' UniqueResult allows at most one draft per document and user; a second match
                ' makes the query fail.
                Return .UniqueResult(Of CanvasTransient)()
            End With
        End Function

#End Region

    End Class

End Namespace
