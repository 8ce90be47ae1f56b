' Renders rule filter terms as SQL expressions for entity rows. The constructor registers ToEntity
' under the "entity" keyword in the inherited Functions table, while extension columns arrive
' through the ToColumn override. Both paths call base join helpers first, so every returned
' fragment names table aliases that those calls register. A fragment is valid only inside SQL that
' also contains those joins.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Queries
	''' <summary>
	''' This predicate is executed in the [dbo].[Entity] table.
	''' </summary>
	Friend NotInheritable Class EntityFilter
		Inherits ForEachFilter

		#Region "Ctor"
		Friend Sub New(query As ForEachQuery)
			MyBase.New(query)
			Me.Functions.Add("entity", AddressOf ToEntity)
		End Sub
		#End Region

		Protected Overrides Function ToColumn(target As ColumnTerm) As String

			' Join ancestors, extensions and references.
			MyBase.JoinAncestors(target.Depth)
			If target.RefIDs IsNot Nothing Then

				MyBase.JoinReferences(target)

			End If
			' The column definition decides the rendering: booleans become a comparison so the
			' column can stand as a condition, list, entity and user columns go to the typed base
			' overloads, and any other class yields the joined column itself.
			Dim extCol As ExtensionColumn = MyBase.LoadExtensionColumn(target, target.ID)
			MyBase.JoinExtension(extCol)

			Select Case extCol.ColumnClass
				Case NameOf(BooleanColumn)
					' For example, a JoinColumn of "x.[Value]" gives "(x.[Value] = 1)".
					Return $"({MyBase.JoinColumn} = 1)"

				Case NameOf(MultiSelectListColumn)
					Return MyBase.ToColumn(target, DirectCast(extCol, MultiSelectListColumn))

				Case NameOf(SingleSelectListColumn)
					Return MyBase.ToColumn(target, DirectCast(extCol, SingleSelectListColumn))

				Case NameOf(EntityColumn)
					Return MyBase.ToColumn(target, DirectCast(extCol, EntityColumn))

				Case NameOf(UserColumn)
					Return MyBase.ToColumn(target, DirectCast(extCol, UserColumn))

				Case Else
					Return MyBase.JoinColumn

			End Select

		End Function

		#Region "TermGetter: Entity"
		''' <summary>
		''' Syntax: entity(get = "name"|"description"|"created-date"|"type"|"type-name")
		''' </summary>
		Private Function ToEntity(target As Term) As String
			Return Me.ToEntity(DirectCast(target, EntityTerm))
		End Function

		''' <summary>
		''' Syntax: entity(get = "name"|"description"|"created-date"|"type"|"type-name")
		''' </summary>
		Private Function ToEntity(target As EntityTerm) As String

			' GetID is required.
			MyBase.CheckGetID(target.Node, target.GetID)

			' Join ancestors.
			MyBase.JoinAncestors(target.Depth)

			' ToLower makes the get value case-insensitive, so "Type-Name" matches "type-name".
			Select Case target.GetID.ToLower
				Case "name"
					Return $"{MyBase.JoinID}.[Name]"

				Case "description"
					Return $"{MyBase.JoinID}.[Description]"

				Case "created-date"
					Return $"{MyBase.JoinID}.[RowCreatedDate]"

				Case "type"
					Return $"{MyBase.JoinEntityType(target.Depth)}.[CustomID]"

				Case "type-name"
					Return $"{MyBase.JoinEntityType(target.Depth)}.[Name]"

				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)

			End Select

		End Function
		#End Region

	End Class
End Namespace
