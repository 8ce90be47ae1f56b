' A view form whose list layout is held in a canvas document and tied to an extension. Building it
' with a form type creates a fresh list-form canvas document. SetExtension then binds the
' extension once, copying the extension's Id into the document and this form's Id into the view.
' DeleteByExtension runs a named session query and deletes every form it returns for a list
' extension. Load fetches one form by id from the current session.
#Region " Imports "

Imports System.Runtime.Versioning
Imports Sydatra.Core.Internals
Imports NHibernate

#End Region

Namespace Explorer

    <Auditable("AuditForm")>
    Public Class DesignableListForm
        Inherits ViewForm
        Implements ICanvasForm

#Region " Properties "

        Private _ext As Extensions.Extension
        Private _doc As Canvas.CanvasDocument

        <Auditable>
        Public Overrides ReadOnly Property FormClass As String
            Get
                Return "DesignableListForm"
            End Get
        End Property

        <Auditable("ExtensionID")>
        Public Overridable Property Extension As Extensions.Extension _
        Implements ICanvasForm.Extension
            Get
                Return _ext
            End Get
            Protected Set(value As Extensions.Extension)
                _ext = value
            End Set
        End Property

        ''' <summary>
        ''' Shadows hides the base member of the same name, exposing the canvas document that
        ''' ICanvasForm requires.
        ''' </summary>
        Public Overridable Shadows Property Document As Canvas.CanvasDocument Implements ICanvasForm.Document
            Get
                Return _doc
            End Get
            Protected Set(value As Canvas.CanvasDocument)
                _doc = value
            End Set
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(formType As FormType)
            MyBase.New(formType)
            ' Every form built this way starts with its own empty document of the list-form canvas
            ' type.
            Document = New Canvas.CanvasDocument(Services.Canvas.CanvasType.ListForm)
        End Sub

#End Region

#Region " Public Methods "

        Public Shared Sub DeleteByExtension(ext As Extensions.Extension)

            ' Deletes the designable list form(s) associated with the specified extension.

            If ext IsNot Nothing AndAlso ext.Id <> 0 AndAlso ext.IsList Then
                With CurrentSession.GetQuery("DesignableListForm.By.Extension")
                    .SetInt32("id", ext.Id)
                    For Each value As DesignableListForm In .List(Of DesignableListForm)()
                        value.Delete()
                    Next
                End With
            End If

        End Sub

        Public Shared Shadows Function Load(id As Integer) As DesignableListForm
            Return CurrentSession.Load(Of DesignableListForm)(id)
        End Function

        Public Overridable Sub SetExtension(ext As Extensions.Extension) _
        Implements ICanvasForm.SetExtension

            ' Binding happens once: a second call throws even if it passes the same extension.
            If Extension IsNot Nothing Then Throw New InvalidOperationException("The Extension assigned to this form cannot be changed!")
            Extension = ext
            ' ext must not be Nothing, since its Id is read right after the assignment.
            Document.ExtensionID = ext.Id
            ' Links the view back to this form through the form's own Id.
            View.FormID = Id

        End Sub

#End Region

    End Class

End Namespace
