' Defines a column that stores several selections from one SelectionList as a bit set in a BINARY
' column, whose width follows the list's BinarySize. Setting the list or resizing it alters the
' stored column, and InUse tests one item's bit across all rows of the extension table.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class MultiSelectListColumn
		Inherits ListColumn

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "MultiSelectListColumn"
			End Get
		End Property

		Public Overrides ReadOnly Property IsUniqueAllowed As Boolean
			Get
				Return False
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Shared Function GetExtensionIDs(ByVal listID As Integer) As IList(Of Integer)
			Dim id As String = GetType(MultiSelectListColumn).Name
			' The query key is built from the class name, so it reads
			' "MultiSelectListColumn.GetExtensionIDs". Renaming the class changes the key.
			Return PersistableBase(Of ExtensionColumn, Integer).GetQuery(id + ".GetExtensionIDs").SetInt32("id", listID).List(Of Integer)()
		End Function

		Protected Friend Overrides Function GetColumnSQL() As String
			Return String.Format("BINARY({0})", GetBinarySize())
		End Function

		Protected Friend Overrides Function InUse(ByVal item As SelectionListItem) As Boolean
			Dim sql As New StringBuilder
			sql.Append("SELECT COUNT_BIG(*) FROM ").AppendLine(Extension.GetTableName(False))
			sql.Append("WHERE (SUBSTRING(").Append(GetColumnName)
			sql.Append(", ").Append(item.BinIndex)
			' Produces WHERE (SUBSTRING(col, BinIndex, 1) & ByteMask) <> 0. T-SQL SUBSTRING counts
			' from 1, so BinIndex 2 with ByteMask 4 tests the third-lowest bit of the second byte.
			sql.Append(", 1) & ").Append(item.ByteMask).Append(") <> 0")

			Return CurrentSession.CreateSQLQuery(sql.ToString(), False).Count > 0
		End Function

		Public Overrides Function SetList(ByVal selList As SelectionList) As Boolean
			MyBase.SetList(selList)
			AlterColumn()
			Return True
		End Function

		Friend Shared Sub Resize(ByVal list As SelectionList)
			Dim id As String = GetType(MultiSelectListColumn).Name
			Dim q = PersistableBase(Of ExtensionColumn, Integer).GetQuery(id + ".List").SetInt32("id", list.Id)
			For Each col As MultiSelectListColumn In q.List(Of MultiSelectListColumn)()
				col.AlterColumn()
			Next
		End Sub

		Private Function GetBinarySize() As Integer
			' Without a list the width is 1, which gives BINARY(1).
			Return If(SelectionList Is Nothing, 1, SelectionList.BinarySize)
		End Function

	End Class

End Namespace
