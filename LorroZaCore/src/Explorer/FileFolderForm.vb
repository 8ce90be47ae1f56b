Imports Sydatra.Data.Audit
Imports LorroZa.Core.Files

Namespace Explorer
''' <summary>
''' Represents a File Folder Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class FileFolderForm : Inherits ViewFormBuiltInOptional

    ''' <summary>
    ''' Gets or sets a value indicating whether uploading 
    ''' files to this folder is allowed.
    ''' </summary>
    Public Overridable Property AllowUploads As Boolean
        Get
            ' Uploads are allowed unless explicitly turned off.
            Return Me.ExtProperties.BooleanValue(FormProperties.ALLOW_UPLOADS, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.ALLOW_UPLOADS) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the default Document Type used when adding 
    ''' new empty Canvas Document Files to this folder.
    ''' </summary>
    <Auditable("docTypeID")> _
    Public Overridable Property DefaultDocType As DocumentType

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "FileFolderForm"
        End Get
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(formType As FormType)
        MyBase.New(formType)
        ' Stored explicitly so the key is present in a new form's XML.
        Me.AllowUploads = True
    End Sub

End Class
End Namespace
