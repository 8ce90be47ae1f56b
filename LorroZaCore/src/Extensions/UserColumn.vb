' Defines a reference column to user identities, whose foreign key points to
' [Identity].[IdentityId].
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class UserColumn
		Inherits ReferenceColumn

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass As String
			Get
				Return "UserColumn"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_TableName As String
			Get
				Return "[Identity]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ColumnName As String
			Get
				Return "[IdentityId]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ConstraintName As String
			Get
				' The name is built from the column's Id, so Id 9 gives [FK_Col_9_Identity] and
				' each column gets its own name.
				Return String.Format("[FK_Col_{0}_Identity]", Id)
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

	End Class

End Namespace
