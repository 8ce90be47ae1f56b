Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports System.Text

Namespace Queries
	''' <summary>
	''' This object creates a native SQL statement for a [OnEachEntity] rule.
	''' </summary>
	Friend NotInheritable Class EntityQuery
		Inherits ForEachQuery

		#Region "Data Members"
		Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of EntityQuery)()
		Private ReadOnly EntityID As Integer
		Private ReadOnly EntTypes As New List(Of String)
		Private ReadOnly IsActive As Boolean
		Private ReadOnly IsGlobal As Boolean
		Private ReadOnly MaxRows As Integer

		'ACL
		Private ReadOnly ACL_UserID As Integer?
		''' <summary>
		''' Both ACL fields stay Nothing when isSecure is false or the user is an admin. AppendWhere
		''' then adds no ACL filter.
		''' </summary>
		Private ReadOnly ACL_GroupIDs As HashSet(Of Integer)
		#End Region

		#Region "Ctor"
		''' <summary>
		''' maxRows of zero or less means no row limit.
		''' </summary>
		Friend Sub New(context As EntityContext, entTypes As String, isActive As Boolean, isGlobal As Boolean, isSecure As Boolean, maxRows As Integer)
			MyBase.New(context)
			Me.EntityID = context.DAL.EntId

			'When no entTypes are specified, the calling rule has requested All EntityTypes (*).
			If Not String.IsNullOrWhiteSpace(entTypes) Then
				Me.EntTypes.AddRange(entTypes.Splitter({","c}))
			End If
			Me.IsActive = isActive
			Me.IsGlobal = isGlobal

			'Load ACL data for the Current User if isSecure is true.
			If isSecure Then

				Dim currentUser As User = User.GetCurrentUser()
				Dim ids As HashSet(Of Integer) = currentUser.GetGroupIDs()
				If Not currentUser.IsAdmin(ids) Then 'Admins have access to ALL records.

					Me.ACL_UserID = currentUser.Id
					Me.ACL_GroupIDs = ids

				End If

			End If

			Me.MaxRows = maxRows
		End Sub
		#End Region

		#Region "Configure Query"
		''' <summary>
		''' Convert a [Where] Term filter to SQL.
		''' </summary>
		Friend Sub Where(root As Term)
			' This assignment replaces any earlier filter, so calling Where twice keeps only the
			' last one.
			MyBase.FilterSQL = New EntityFilter(Me).ToSQL(root)
		End Sub

		''' <summary>
		''' Convert an [OrderBy] ColumnTerm to SQL.
		''' </summary>
		Friend Sub OrderBy(target As ColumnTerm)

			' Join ancestors, references and get extension column.
			MyBase.JoinAncestors(target.Depth)
			If target.RefIDs IsNot Nothing Then

				MyBase.JoinReferences(target)

			End If
			Dim extCol As ExtensionColumn = MyBase.LoadExtensionColumn(target, target.ID)

			' Join the extension tables.
			MyBase.JoinExtension(extCol)

			' Create Expression
			Dim expression As New OrderByExpression(target.Ascending)

			' List, entity and user columns get class-specific ordering. All other classes sort on
			' the raw joined column.
			Select Case extCol.ColumnClass
				Case NameOf(MultiSelectListColumn)
					MyBase.OrderBy(target,
								   expression,
								   DirectCast(extCol, MultiSelectListColumn))

				Case NameOf(SingleSelectListColumn)
					MyBase.OrderBy(target,
								   expression,
								   DirectCast(extCol, SingleSelectListColumn))

				Case NameOf(EntityColumn)
					MyBase.OrderBy(target,
								   expression,
								   DirectCast(extCol, EntityColumn))

				Case NameOf(UserColumn)
					MyBase.OrderBy(target,
								   expression,
								   DirectCast(extCol, UserColumn))

				Case Else
					expression.Column = MyBase.JoinColumn

			End Select

			' The expression is registered only after its Column has been set.
			MyBase.OrderBy(target, expression)

		End Sub

		''' <summary>
		''' Convert an [OrderBy] EntityTerm to SQL.
		''' </summary>
		Friend Sub OrderBy(target As EntityTerm)

			' GetID is required.
			MyBase.CheckGetID(target.Node, target.GetID)

			' Create Expression
			Dim expression As New OrderByExpression(target.Ascending)

			' Join ancestors.
			MyBase.JoinAncestors(target.Depth)

			Select Case target.GetID.ToLower
				Case "name"
					expression.Column = $"{MyBase.JoinID}.[Name]"

				Case "description"
					expression.Column = $"{MyBase.JoinID}.[Description]"

				Case "created-date"
					expression.Column = $"{MyBase.JoinID}.[RowCreatedDate]"

				Case "type"
					expression.Column = $"{MyBase.JoinEntityType(target.Depth)}.[CustomID]"

				Case "type-name"
					expression.Column = $"{MyBase.JoinEntityType(target.Depth)}.[Name]"

				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)

			End Select

			' The cast selects the base overload that takes a Term.
			MyBase.OrderBy(DirectCast(target, Term), expression)

		End Sub
		#End Region

		#Region "Create SQL"
		''' <summary>
		''' The IDs of the entities, in order. Where and OrderBy must run before this.
		''' </summary>
		Friend Function GetEntityIDs() As IList(Of Integer)
			Dim sql As String = Me.CreateSQL()
			If Log.IsDebugEnabled Then Log.DebugFormat("sql = [{1}{0}{1}]", sql, vbNewLine)

			Dim q = Sydatra.Data.CurrentSession.CreateSQLQuery(sql, False)
			q.SetParameterList("status", MyBase.GetStatuses(Me.IsActive))
			If Not Me.IsGlobal Then q.SetInt32("parent", Me.EntityID)
			If Me.EntTypes.Count > 0 Then q.SetParameterList("types", Me.EntTypes)
			If Me.ACL_UserID.HasValue Then
				q.SetInt32("uid", Me.ACL_UserID.Value)
				' IN () is no SQL: a user in no group gets a group ID that no identity has.
				q.SetParameterList("gids", If(Me.ACL_GroupIDs.Count > 0, Me.ACL_GroupIDs.ToList(), New List(Of Integer) From {0}))
			End If
			Return q.List(Of Integer)()
		End Function

		Friend Function CreateSQL() As String

			' Parts are appended as SELECT, FROM, joins, WHERE, then ORDER BY. Reordering them
			' produces invalid SQL.
			Dim sql As New StringBuilder
			Dim keyColumn As String = "e0.[EntityID]"

			'Only return the TopsIDs.
			If Me.MaxRows > 0 Then
				' For example, MaxRows 50 gives "SELECT TOP (50) e0.[EntityID]". Zero or a
				' negative value returns every row.
				sql.AppendLine($"SELECT TOP ({Me.MaxRows}) {keyColumn}")
			Else
				sql.AppendLine($"SELECT {keyColumn}")
			End If

			sql.AppendLine("FROM [dbo].[Entity] AS e0")
			' This is an inner join, so entities without a type row never appear. WHERE and the
			' ACL filter both need alias et0.
			sql.AppendLine("JOIN [dbo].[Entity_Type] AS et0 ON et0.[EntityTypeID] = e0.[EntityTypeID]")

			'Add joins
			Me.AppendJoins(sql)

			'Add where clause
			Me.AppendWhere(sql)

			'Add OrderBy
			Me.AppendOrderBy(sql, keyColumn)

			' Return Sql.
			Return sql.ToString()

		End Function

		Private Sub AppendWhere(sql As StringBuilder)

			'Explorable & Active
			sql.AppendLine("WHERE et0.[IsExplorable] = 1")
			' Named parameters must be bound at execution. :types appears only when EntTypes is
			' non-empty, and :uid and :gids only when the ACL filter is added.
			sql.AppendLine("AND e0.[Status] IN (:status)")

			' If the filter is not global, add the EntityID.
			If Not Me.IsGlobal Then
				' This matches direct children of the parent only. Deeper descendants are
				' excluded.
				sql.AppendLine("AND e0.[ParentID] = :parent")
			End If

			'EntTypes
			If Me.EntTypes.Count > 0 Then
				sql.AppendLine("AND et0.[CustomID] IN (:types)")
			End If

			'Filters
			If Not String.IsNullOrWhiteSpace(MyBase.FilterSQL) Then
				' A blank filter is skipped, so no dangling AND is written.
				sql.Append("AND ").AppendLine(MyBase.FilterSQL)
			End If

			'Based on the current user's acl.
			If Me.ACL_UserID.HasValue Then
				sql.Append("AND ").AppendLine(GetAclFilter())
			End If

		End Sub

		''' <summary>
		''' ACL Filter.
		''' <para>see [dbo].[uspSecurityGetReadableIDs]</para>
		''' </summary>
		Private Shared Function GetAclFilter() As String
			' Entries come from the type ACL, plus the record ACL when the type is securable. A
			' record entry for an identity overrides the type entry for that identity. The user's
			' own entries override group entries. With flags 0 or 1, allow 1 and deny 0 give 1 &
			' ~0 = 1, so the row is readable; any deny gives 1 & ~1 = 0. With no matching entries
			' MAX is NULL, so the comparison fails and the row is hidden.
			Return <![CDATA[
(
	SELECT MAX([ReadAllowed]) & ~MAX([ReadDenied])
	FROM [dbo].[ACE] AS a
	WHERE
	[AclID] IN (et0.[AclID], CASE WHEN et0.[IsSecurable] = 1 THEN e0.[AclID] ELSE NULL END)
	AND (
		a.[AclID] = e0.[AclID]
		OR (
			a.[AclID] = et0.[AclID]
			AND (
				et0.[IsSecurable] = 0
				OR NOT EXISTS (
					SELECT *
					FROM [dbo].[ACE]
					WHERE [AclID] = e0.[AclID]
                    AND [IdentityID] = a.[IdentityID]
				)
			)
		)
	)
	AND (
		(a.[IdentityID] = :uid)
		OR (
			a.[IdentityID] IN (:gids)
			AND NOT EXISTS (
				SELECT *
				FROM [dbo].[ACE]
				WHERE [AclID] IN (et0.[AclID], CASE WHEN et0.[IsSecurable] = 1 THEN e0.[AclID] ELSE NULL END)
				AND [IdentityID] = :uid
			)
		)
	)
) = 1
]]>.Value.Trim() 'THIS CANNOT BE A CONSTANT only referenced from one place.
		End Function
		#End Region

	End Class
End Namespace
