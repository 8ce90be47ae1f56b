' Defines a column that holds one selection per row as the INT id of a list item. Its foreign key
' points to [Selection_List_Item].[ListItemId] and is named from Id, for example
' FK_Col_42_Selection_List_Item. IsSingleSelect is True, and InUse counts the rows that hold a
' given item.
Imports System.Text

Imports Sydatra.Data
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class SingleSelectListColumn
		Inherits ListColumn

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "SingleSelectListColumn"
			End Get
		End Property

		Public Overrides ReadOnly Property IsSingleSelect As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_TableName As String
			Get
				Return "[Selection_List_Item]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ColumnName As String
			Get
				Return "[ListItemId]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ConstraintName As String
			Get
				Return String.Format("FK_Col_{0}_Selection_List_Item", Id)
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "INT"
		End Function

		Protected Friend Overrides Function InUse(ByVal item As SelectionListItem) As Boolean
			Dim sql As New StringBuilder
			sql.Append("SELECT COUNT_BIG(*) FROM ").AppendLine(Extension.GetTableName(False))
			' Matches the item's Id directly, because each row stores at most one item. Any
			' matching row makes InUse return True.
			sql.Append("WHERE ").Append(GetColumnName).Append(" = ").Append(item.Id)

			Return CurrentSession.CreateSQLQuery(sql.ToString(), False).Count > 0
		End Function

	End Class

End Namespace
