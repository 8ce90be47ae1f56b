Imports Sydatra.Data.Audit
Imports LorroZa.Core.Queries

Namespace Explorer
''' <summary>
''' Represents a Form that contains a View. This is an abstract class.
''' </summary>
Public MustInherit Class ViewForm : Inherits Form

    Private _view As View

    ''' <summary>
    ''' Gets or sets the View associated with this form.
    ''' </summary>
    <Auditable("viewID")> _
    Public Overridable Property View As View
        Get
            Return _view
        End Get
        Protected Set(value As View)
            _view = value
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' hide constructor
    Protected Sub New(formType As FormType)
        MyBase.New(formType)
        ' Every view form creates its own system view keyed by "sys$form." plus the Form Type's
        ' CustomID and named after the Form Type. The base constructor has already rejected a
        ' Nothing formType.
        Me.View = View.CreateSystemView(formType.ViewCustomID, formType.Name, False)
    End Sub

End Class
End Namespace
