' Renders filter terms for file rows as SQL expressions. There are three entry points: entity(...)
' terms go to ToEntity, file(...) terms go to ToFile, and extension columns go to the ToColumn
' override, which matches EntityFilter's. ToEntity shifts the term's depth by one before joining
' ancestors. ToFile reads the aliases e0 and f directly and adds joins only for document types and
' folders. Returned fragments are valid only inside SQL that provides e0, f and every alias that
' the join calls register.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Queries
	Friend NotInheritable Class FileFilter
		Inherits ForEachFilter

		#Region "Ctor"
		Friend Sub New(query As ForEachQuery)
			MyBase.New(query)
			Me.Functions.Add("entity", AddressOf ToEntity)
			Me.Functions.Add("file", AddressOf ToFile)
		End Sub
		#End Region

		Protected Overrides Function ToColumn(target As ColumnTerm) As String

			' Join ancestors, extensions and references.
			MyBase.JoinAncestors(target.Depth)
			If target.RefIDs IsNot Nothing Then

				MyBase.JoinReferences(target)

			End If
			Dim extCol As ExtensionColumn = MyBase.LoadExtensionColumn(target, target.ID)
			MyBase.JoinExtension(extCol)

			Select Case extCol.ColumnClass
				Case NameOf(BooleanColumn)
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
			MyBase.JoinAncestors(target.Depth + 1)

			' Depth is offset by one here and in the type cases, so entity(depth = 0) joins
			' ancestors at level 1. That is one level more than EntityFilter uses for the same
			' term.
			Select Case target.GetID.ToLower
				Case "name"
					Return $"{MyBase.JoinID}.[Name]"

				Case "description"
					Return $"{MyBase.JoinID}.[Description]"

				Case "created-date"
					Return $"{MyBase.JoinID}.[RowCreatedDate]"

				Case "type"
					Return $"{MyBase.JoinEntityType(target.Depth + 1)}.[CustomID]"

				Case "type-name"
					Return $"{MyBase.JoinEntityType(target.Depth + 1)}.[Name]"

				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)

			End Select

		End Function
		#End Region

		#Region "TermGetter: File"
		''' <summary>
		''' Syntax: file(get = "full-name"|"name"|"extension"|"created-date"|"size"|"doc-type"|"doc-type-name"|"folder"|"folder-name")
		''' </summary>
		Private Function ToFile(target As Term) As String
			' A term of any type other than FileTerm makes DirectCast throw InvalidCastException.
			Return Me.ToFile(DirectCast(target, FileTerm))
		End Function

		''' <summary>
		''' Syntax: file(get = "full-name"|"name"|"extension"|"created-date"|"size"|"doc-type"|"doc-type-name"|"folder"|"folder-name")
		''' </summary>
		Private Function ToFile(target As FileTerm) As String

			' GetID is required.
			MyBase.CheckGetID(target.Node, target.GetID)

			' Name, extension, created date and size come straight from e0 and f with no join;
			' only the type and folder getters add joins.
			Select Case target.GetID.ToLower()
				Case "full-name"
					' CONCAT joins name and extension, so "report" and ".pdf" give "report.pdf".
					' In SQL Server, CONCAT treats a NULL extension as an empty string.
					Return "CONCAT(e0.[Name], f.[Extension])"

				Case "name"
					Return "e0.[Name]"

				Case "extension"
					Return "f.[Extension]"

				Case "created-date"
					Return "e0.[RowCreatedDate]"

				Case "size"
					Return "f.[FileSize]"

				Case "doc-type"
					Return $"{Me.JoinDocType()}.[CustomID]"

				Case "doc-type-name"
					Return $"{Me.JoinDocType()}.[Name]"

				Case "folder"
					Return $"{Me.JoinFolder()}.[CustomID]"

				Case "folder-name"
					Return $"{Me.JoinFolder()}.[Name]"

				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)

			End Select

		End Function
		#End Region

		#Region "Join Logic"
		''' <summary>
		''' Create a JOIN for [Document_Type] and return the table alias.
		''' </summary>
		Private Function JoinDocType() As String

			' The alias is fixed, so doc-type and doc-type-name in one filter both register the
			' join under the same key "dt".
			Dim doc_type As String = "dt"

			MyBase.Joins.Add(doc_type, "JOIN [dbo].[Document_Type] AS {0} ON {0}.[DocTypeID] = f.[DocTypeID]", doc_type)

			Return doc_type

		End Function

		''' <summary>
		''' Create a JOIN for [Explorer_Folder] and return the table alias.
		''' </summary>
		Private Function JoinFolder() As String

			' As with the document type join, the alias "ef" serves as both the key and the table
			' name in the SQL.
			Dim folder As String = "ef"

			MyBase.Joins.Add(folder, "JOIN [dbo].[Explorer_Folder] AS {0} ON {0}.[FolderID] = f.[FolderID]", folder)

			Return folder

		End Function
		#End Region

	End Class
End Namespace
