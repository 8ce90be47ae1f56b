Imports System.Text
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Queries
	''' <summary>
	''' This object creates a native SQL statement for a [for-each-file] rule: the files (e0, with
	''' their file row f) under the current record, or anywhere when global.
	''' </summary>
	Friend NotInheritable Class FileQuery
		Inherits ForEachQuery

		Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of FileQuery)()
		Private ReadOnly EntityID As Integer
		Private ReadOnly DocTypes As New List(Of String)
		Private ReadOnly FolderIDs As New List(Of String)
		Private ReadOnly IsActive As Boolean
		Private ReadOnly IsGlobal As Boolean
		Private ReadOnly MaxRows As Integer

		''' <summary>
		''' docTypes and folderIDs are comma-separated custom IDs; blank means any. maxRows of zero
		''' or less means no row limit.
		''' </summary>
		Friend Sub New(context As EntityContext, docTypes As String, folderIDs As String, isActive As Boolean, isGlobal As Boolean, maxRows As Integer)
			MyBase.New(context)
			Me.EntityID = context.DAL.EntId
			If Not String.IsNullOrWhiteSpace(docTypes) Then Me.DocTypes.AddRange(docTypes.Splitter({","c}))
			If Not String.IsNullOrWhiteSpace(folderIDs) Then Me.FolderIDs.AddRange(folderIDs.Splitter({","c}))
			Me.IsActive = isActive
			Me.IsGlobal = isGlobal
			Me.MaxRows = maxRows
		End Sub

		''' <summary>
		''' Convert a [Where] Term filter to SQL; replaces any earlier filter.
		''' </summary>
		Friend Sub Where(root As Term)
			MyBase.FilterSQL = New FileFilter(Me).ToSQL(root)
		End Sub

		''' <summary>
		''' Convert an [OrderBy] ColumnTerm to SQL.
		''' </summary>
		Friend Sub OrderBy(target As ColumnTerm)
			MyBase.JoinAncestors(target.Depth)
			If target.RefIDs IsNot Nothing Then MyBase.JoinReferences(target)
			Dim extCol As ExtensionColumn = MyBase.LoadExtensionColumn(target, target.ID)
			MyBase.JoinExtension(extCol)

			Dim expression As New OrderByExpression(target.Ascending)
			Select Case extCol.ColumnClass
				Case NameOf(MultiSelectListColumn) : MyBase.OrderBy(target, expression, DirectCast(extCol, MultiSelectListColumn))
				Case NameOf(SingleSelectListColumn) : MyBase.OrderBy(target, expression, DirectCast(extCol, SingleSelectListColumn))
				Case NameOf(EntityColumn) : MyBase.OrderBy(target, expression, DirectCast(extCol, EntityColumn))
				Case NameOf(UserColumn) : MyBase.OrderBy(target, expression, DirectCast(extCol, UserColumn))
				Case Else : expression.Column = MyBase.JoinColumn
			End Select
			MyBase.OrderBy(target, expression)
		End Sub

		''' <summary>
		''' Convert an [OrderBy] EntityTerm to SQL: the field of the file's record (depth 0) or of its
		''' ancestors, as in a filter.
		''' </summary>
		Friend Sub OrderBy(target As EntityTerm)
			Dim expression As New OrderByExpression(target.Ascending) With {.Column = New FileFilter(Me).ToSQL(target)}
			MyBase.OrderBy(DirectCast(target, Term), expression)
		End Sub

		''' <summary>
		''' Convert an [OrderBy] FileTerm to SQL.
		''' </summary>
		Friend Sub OrderBy(target As FileTerm)
			Dim expression As New OrderByExpression(target.Ascending) With {.Column = New FileFilter(Me).ToSQL(target)}
			MyBase.OrderBy(DirectCast(target, Term), expression)
		End Sub

		''' <summary>
		''' The IDs of the files, in order. Where and OrderBy must run before this.
		''' </summary>
		Friend Function GetFileIDs() As IList(Of Integer)
			Dim sql = Me.CreateSQL()
			If Log.IsDebugEnabled Then Log.DebugFormat("sql = [{1}{0}{1}]", sql, vbNewLine)

			Dim q = Sydatra.Data.CurrentSession.CreateSQLQuery(sql, False)
			q.SetParameterList("status", MyBase.GetStatuses(Me.IsActive))
			If Not Me.IsGlobal Then q.SetInt32("parent", Me.EntityID)
			If Me.DocTypes.Count > 0 Then q.SetParameterList("types", Me.DocTypes)
			If Me.FolderIDs.Count > 0 Then q.SetParameterList("folders", Me.FolderIDs)
			Return q.List(Of Integer)()
		End Function

		Friend Function CreateSQL() As String
			Dim sql As New StringBuilder
			Dim keyColumn As String = "e0.[EntityID]"

			If Me.MaxRows > 0 Then
				sql.AppendLine($"SELECT TOP ({Me.MaxRows}) {keyColumn}")
			Else
				sql.AppendLine($"SELECT {keyColumn}")
			End If
			sql.AppendLine("FROM [dbo].[Entity] AS e0")
			sql.AppendLine("JOIN [dbo].[Entity_Type] AS et0 ON et0.[EntityTypeID] = e0.[EntityTypeID]")
			sql.AppendLine("JOIN [dbo].[File] AS f ON f.[EntityID] = e0.[EntityID]")
			Me.AppendJoins(sql)

			sql.AppendLine("WHERE e0.[Status] IN (:status)")
			If Not Me.IsGlobal Then sql.AppendLine("AND e0.[ParentID] = :parent")
			If Me.DocTypes.Count > 0 Then
				sql.AppendLine("AND f.[DocTypeID] IN (SELECT [DocTypeID] FROM [dbo].[Document_Type] WHERE [CustomID] IN (:types))")
			End If
			If Me.FolderIDs.Count > 0 Then
				sql.AppendLine("AND f.[FolderID] IN (SELECT [FolderID] FROM [dbo].[Explorer_Folder] WHERE [CustomID] IN (:folders))")
			End If
			If Not String.IsNullOrWhiteSpace(MyBase.FilterSQL) Then sql.Append("AND ").AppendLine(MyBase.FilterSQL)

			Me.AppendOrderBy(sql, keyColumn)
			Return sql.ToString()
		End Function

	End Class
End Namespace
