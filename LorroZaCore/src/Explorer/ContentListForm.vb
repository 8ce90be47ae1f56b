Imports Sydatra.Data.Audit
Imports LorroZa.Services.Explorer.Model

Namespace Explorer
''' <summary>
''' Represents a Content List Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class ContentListForm : Inherits ViewForm

    ''' <summary>
    ''' Gets or sets a value indicating whether additional list entities
    ''' can be created manually.
    ''' </summary>
    Public Overridable Property AllowCreateEntity As Boolean
        Get
            ' A missing key reads as True. The constructor also stores True, so new forms carry
            ' the key explicitly.
            Return Me.ExtProperties.BooleanValue(FormProperties.ALLOW_CREATE_ENTITY, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.ALLOW_CREATE_ENTITY) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating the default action when double-clicking a
    ''' Content List Item in the Explorer.
    ''' </summary>
    Public Overridable Property DoubleClickMode As DoubleClickMode
        Get
            ' Stored by enum member name and parsed case-insensitively. A blank value reads as
            ' Default, but a name no longer in DoubleClickMode throws on read.
            Return Me.ExtProperties.GetEnumValue(Of DoubleClickMode)(FormProperties.DOUBLE_CLICK_MODE, DoubleClickMode.Default)
        End Get
        Set(value As DoubleClickMode)
            Me.ExtProperties.StringValue(FormProperties.DOUBLE_CLICK_MODE) = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to automatically
    ''' open newly created list entities in the Canvas.
    ''' </summary>
    Public Overridable Property PromptAfterCreate As Boolean
        Get
            Return Me.ExtProperties.BooleanValue(FormProperties.PROMPT_AFTER_CREATE, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.PROMPT_AFTER_CREATE) = value
        End Set
    End Property

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "ContentListForm"
        End Get
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' internally used by FormType
    Friend Sub New(formType As FormType)
        MyBase.New(formType)
        ' Writing the defaults here puts them into the extended property XML, so a new form's
        ' ExtPropertiesXML is never Nothing.
        Me.AllowCreateEntity = True
        Me.DoubleClickMode = DoubleClickMode.Default
        Me.PromptAfterCreate = True
    End Sub

End Class
End Namespace
