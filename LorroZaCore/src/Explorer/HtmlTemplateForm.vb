Imports Sydatra.Data.Audit
Imports LorroZa.Core.Resources

Namespace Explorer
''' <summary>
''' Represents an HTML Template File Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class HtmlTemplateForm : Inherits Form

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "HtmlTemplateForm"
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the Resource that represents
    ''' the template.
    ''' </summary>
    <Auditable("resourceId")> _
    Public Overridable Property Resource As Resource

#Region " Constructor "

    ' hide constructor
    Protected Sub New()
    End Sub

    ' internally used by FormType
    Friend Sub New(formType As FormType)
        ' No Resource is assigned here, so a form built by CreateForm has no template until
        ' Resource is set.
        MyBase.New(formType)
    End Sub

#End Region

End Class
End Namespace
