Imports Sydatra.Data.Audit

Namespace Explorer
''' <summary>
''' Represents a Custom Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class CustomForm : Inherits Form

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "CustomForm"
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the Form's 
    ''' Navigation pane is hidden.
    ''' </summary>
    ''' <value>true if the Navigation pane is hidden; otherwise, false.</value>
    Public Overridable Property IsNavigationHidden As Boolean
        Get
            ' A missing key means the navigation pane is shown.
            Return Me.ExtProperties.BooleanValue(FormProperties.HIDE_NAVIGATION, False)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.HIDE_NAVIGATION) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the URL of the content to display.
    ''' </summary>
    Public Overridable Property URL As String
        Get
            ' There is no default: this returns Nothing until a URL is set.
            Return Me.ExtProperties.StringValue(FormProperties.CUSTOM_URL)
        End Get
        Set(value As String)
            Me.ExtProperties.StringValue(FormProperties.CUSTOM_URL) = value
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(ByVal formType As FormType)
        MyBase.New(formType)
        ' Stores False explicitly so the key is in the XML from the start, even though a missing
        ' key already reads as False.
        Me.IsNavigationHidden = False
    End Sub

End Class
End Namespace
