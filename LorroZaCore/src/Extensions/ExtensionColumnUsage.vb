' Reports where an extension column is used and whether its table holds values for it. GetForms
' and GetSearchGroups map named-query rows to ColumnUsage objects that carry a type and a name.
' The data checks run COUNT_BIG over the column's bracketed name against the extension's table, or
' against its audit table when GetTableName receives True.
#Region " Imports "

Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Text
Imports Sydatra.Data
Imports NHibernate

#End Region

Namespace Extensions
Public NotInheritable Class ColumnUsage
    Public Sub New()
        MyBase.New()
    End Sub
    Property Type() As String
    Property Name() As String

End Class

Public Module ExtensionColumnUsage

    Public Function GetForms(ByVal col As ExtensionColumn) As IEnumerable(Of ColumnUsage)
        Return CurrentSession.GetQuery("ExtensionColumn.GetForms").SetInt32("id", col.Id).TransList(Of ColumnUsage)()
    End Function

    Public Function GetSearchGroups(ByVal col As ExtensionColumn) As IEnumerable(Of ColumnUsage)
        Return CurrentSession.GetQuery("ExtensionColumn.GetSearchGroups").SetInt32("id", col.Id).TransList(Of ColumnUsage)()
    End Function

    Public Function HasData(ByVal col As ExtensionColumn) As Boolean
        Return HasDataCount(col) > 0
    End Function

    Public Function HasDataCount(ByVal col As ExtensionColumn) As Long
        ' A column that was never saved has no table column, so the result is 0 without a query.
        ' COUNT_BIG of a column counts only non-null values, so rows whose value is null add
        ' nothing.
        If col.Id = 0 Then Return 0

        Dim sql = New StringBuilder()
        sql.Append("SELECT COUNT_BIG(").Append(col.GetColumnName()).AppendLine(")")
        sql.Append("FROM ").AppendLine(col.Extension.GetTableName(False))

        Return CurrentSession.CreateSQLQuery(sql.ToString(), False).Count()
    End Function

    Public Function HasAuditData(ByVal col As ExtensionColumn) As Boolean
        Return HasAuditDataCount(col) > 0
    End Function

    Public Function HasAuditDataCount(ByVal col As ExtensionColumn) As Long
        If col.Id = 0 Then Return 0

        Dim sql = New StringBuilder()
        sql.Append("SELECT COUNT_BIG(").Append(col.GetColumnName()).AppendLine(")")
        sql.Append("FROM ").AppendLine(col.Extension.GetTableName(True))

        Return CurrentSession.CreateSQLQuery(sql.ToString(), False).Count()
    End Function
End Module
End Namespace
