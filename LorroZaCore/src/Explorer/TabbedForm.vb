Imports Sydatra.Data.Audit

Namespace Explorer
''' <summary>
''' Represents a Tabbed Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class TabbedForm : Inherits Form

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "TabbedForm"
        End Get
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(formType As FormType)
        MyBase.New(formType)
    End Sub

    ''' <summary>
    ''' Creates a new Tabbed Form.
    ''' </summary>
    Public Shared Function Create() As TabbedForm
        ' Requires a Form Type with custom ID "tabbed" whose class is TabbedForm; otherwise the
        ' base constructor throws. The form returned is unsaved.
        Return New TabbedForm(FormType.Load("tabbed"))
    End Function

End Class
End Namespace
