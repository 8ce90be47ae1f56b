Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports LorroZa.Core.Security
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Extensions
Imports LorroZa.Services.Canvas

Namespace Explorer
''' <summary>
''' Represents a List Data Form. 
''' </summary>
<Auditable("AuditForm")> _
Public Class ListDataForm : Inherits ViewForm

    Private _ext As Extension
    Private _doc As CanvasDocument

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "ListDataForm"
        End Get
    End Property

    ''' <summary>
    ''' Gets the List Extension associated with this form.
    ''' </summary>
    <Auditable("ExtensionID")> _
    Public Overridable Property Extension As Extension
        Get
            Return _ext
        End Get
        Protected Set(value As Extension)
            _ext = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the Canvas Document associated with this form.
    ''' </summary>
    <Auditable("DocumentID")> _
    Public Overridable Property Document As CanvasDocument
        Get
            Return _doc
        End Get
        Protected Set(value As CanvasDocument)
            _doc = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether new list data
    ''' can be created.
    ''' </summary>
    Public Overridable Property IsCreateAllowed As Boolean
        Get
            ' Create, delete and update all read as True when the key is missing.
            Return Me.ExtProperties.BooleanValue(FormProperties.ALLOW_CREATE, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.ALLOW_CREATE) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether list data
    ''' can be deleted.
    ''' </summary>
    Public Overridable Property IsDeleteAllowed As Boolean
        Get
            Return Me.ExtProperties.BooleanValue(FormProperties.ALLOW_DELETE, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.ALLOW_DELETE) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether list data
    ''' can be modified.
    ''' </summary>
    Public Overridable Property IsUpdateAllowed As Boolean
        Get
            Return Me.ExtProperties.BooleanValue(FormProperties.ALLOW_UPDATE, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.ALLOW_UPDATE) = value
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(ByVal formType As FormType)
        MyBase.New(formType)
        ' Each list data form gets its own new list-extension canvas document. Its ExtensionID is
        ' filled in later by SetExtension.
        Me.Document = New CanvasDocument(CanvasType.ListExtension, False)
    End Sub

    ''' <summary>
    ''' Deletes all associated forms for the specified Extension. 
    ''' </summary>
    ''' <param name="ext">The Extension of the forms to delete.</param>
    ''' <remarks>No action is taken if the specified Extension is Nothing or 
    ''' is not a List Extension.</remarks>
    Public Shared Sub DeleteByExtension(ext As Extension)
        ' Id <> Nothing compares against 0, so an extension whose Id is still 0 is ignored, as is
        ' any extension that is not a list.
        If (ext IsNot Nothing) AndAlso (ext.Id <> Nothing) AndAlso ext.IsList Then
            Dim q As NHibernate.IQuery = Form.GetQuery("ListDataForm.By.Extension")
            q.SetInt32("id", ext.Id)
            ' Each form goes through its own Delete, so its folder reference is also cleared.
            For Each f As ListDataForm In q.List(Of ListDataForm)()
                f.Delete()
            Next
        End If
    End Sub

    Public Overridable Sub SetExtension(ext As Extension)

        ' The extension can be set only once. A second call throws even when it passes the same
        ' extension.
        If Me.Extension IsNot Nothing Then
            Throw New InvalidOperationException("The Extension assigned to this form cannot be changed!")
        End If

        ' A Nothing ext throws at the next line, after Extension has already been set to Nothing.
        Me.Extension = ext
        Me.Document.ExtensionID = ext.Id
        ' Tags the view with this form's Id. On a form whose Id is still 0, the view receives 0.
        Me.View.FormID = Me.Id

    End Sub

    ''' <summary>
    ''' Loads a List Data Form by its identifier.
    ''' </summary>
    ''' <param name="id">The identifier of the form to load.</param>
    Public Shared Shadows Function Load(id As Integer) As ListDataForm
        Return CurrentSession.Load(Of ListDataForm)(id)
    End Function

End Class
End Namespace
