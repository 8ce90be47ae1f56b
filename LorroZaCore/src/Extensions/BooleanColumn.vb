' Defines the kind of extension column that holds a true/false value. It reports the SQL type BIT
' and the class name "BooleanColumn", and it adds an icon and a label that are audited along with
' the base column's properties. Instances are built through the Friend constructor, which passes
' the column type, name and description on to ExtensionColumn.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit
Namespace Extensions
<Auditable("AuditExtensionColumn")> _
Public Class BooleanColumn
    Inherits ExtensionColumn

    Protected Sub New()
        MyBase.New()
    End Sub

    Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
        MyBase.New(columnType, name, desc)
    End Sub

    Protected Friend Overrides Function GetColumnSQL() As String
        Return "BIT"
    End Function

    <Auditable()> _
 Public Overrides ReadOnly Property ColumnClass() As String
        Get
            Return "BooleanColumn"
        End Get
    End Property

    Private _Icon As String
    <Auditable()> _
 Public Overridable Property Icon() As String
        Get
            Return _Icon
        End Get
        Set(ByVal value As String)
            _Icon = value
        End Set
    End Property

    Private _Label As String
    <Auditable()> _
 Public Overridable Property Label() As String
        Get
            Return _Label
        End Get
        Set(ByVal value As String)
            _Label = value
        End Set
    End Property


End Class

End Namespace
