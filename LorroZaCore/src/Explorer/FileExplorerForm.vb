Imports Sydatra.Data.Audit
Imports LorroZa.Services.Explorer.Model

Namespace Explorer
''' <summary>
''' Represents a File Explorer Form.
''' </summary>
<Auditable("AuditForm")> _
Public Class FileExplorerForm : Inherits ViewFormBuiltInOptional

    ''' <summary>
    ''' Gets or sets a value indicating which panes are visible.
    ''' </summary>
    Public Overridable Property ExplorerMode As FileExplorerMode
        Get
            ' A missing or blank value reads as ListAndDetails. Values are stored by member name,
            ' so renaming an enum member makes stored values fail to parse.
            Return Me.ExtProperties.GetEnumValue(Of FileExplorerMode)(FormProperties.FILE_EXPLORER_MODE, FileExplorerMode.ListAndDetails)
        End Get
        Set(value As FileExplorerMode)
            Me.ExtProperties.StringValue(FormProperties.FILE_EXPLORER_MODE) = value.ToString
        End Set
    End Property

    ''' <inheritdoc/>
    <Auditable()> _
    Public Overrides ReadOnly Property FormClass As String
        Get
            Return "FileExplorerForm"
        End Get
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' used internally by FormType
    Friend Sub New(formType As FormType)
        MyBase.New(formType)
        ' Stores the mode explicitly so new forms carry it in their XML.
        Me.ExplorerMode = FileExplorerMode.ListAndDetails
    End Sub

End Class
End Namespace
