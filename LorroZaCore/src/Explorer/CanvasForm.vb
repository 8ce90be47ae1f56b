Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Extensions
Imports LorroZa.Services.Canvas

Namespace Explorer
''' <summary>
''' Represents an Explorer Form containing a Canvas Document.
''' </summary>
<Auditable("AuditForm")> _
Public Class CanvasForm : Inherits Form

    ''' <summary>
    ''' Set only through the constructors or by the data layer; CanvasForm never replaces it after
    ''' construction.
    ''' </summary>
    Private _doc As Canvas.CanvasDocument
    ''' <summary>
    ''' Gets the type of this form.
    ''' </summary>
    ''' <value>The string "CanvasForm".</value>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "CanvasForm"
        End Get
    End Property

    ''' <summary>
    ''' Gets the Canvas Document contained in this form.
    ''' </summary>
    <Auditable("DocumentId")> _
    Public Overridable Property Document() As Canvas.CanvasDocument
        Get
            Return _doc
        End Get
        Protected Set(value As Canvas.CanvasDocument)
            _doc = value
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(formType As FormType)
        MyBase.New(formType)
        ' Every form built through a Form Type starts with its own new general canvas document.
        ' The protected constructor leaves Document empty.
        Document = New Canvas.CanvasDocument(CanvasType.GeneralCanvas, False)
    End Sub

    ''' <summary>
    ''' Creates a new unsaved Canvas Form.
    ''' </summary>
    ''' <returns>A new unsaved Canvas Form.</returns>
    Public Shared Function Create() As CanvasForm
        ' Throws in the base constructor if no Form Type with custom ID "canvas" exists or its
        ' class is not CanvasForm. The form returned is unsaved.
        Return New CanvasForm(FormType.Load("canvas"))
    End Function

    ''' <summary>
    ''' Loads the form from the data source.
    ''' </summary>
    ''' <param name="id">The identifier of the form to load.</param>
    ''' <returns>The Canvas Form if found; otherwise, Nothing.</returns>
    Public Shared Shadows Function Load(id As Integer) As CanvasForm
        ' Shadows the inherited Load so callers get a typed CanvasForm.
        Return CurrentSession.Load(Of CanvasForm)(id)
    End Function

End Class
End Namespace
