' Loads a view, and optionally a list data extension, by id and runs the view's query to get the
' entity ids to report on. Each entity id can be paired with an extension row id. Init must run
' before Execute, because the parameterless constructor leaves State empty; subclasses such as
' XmlReportView call Init themselves. Execute gets a query from ReportViewState, which loads the
' palette once and keeps it. It then adds a context filter and the extension row column as needed,
' runs the query, and writes the row counts back into the ReportContext.
Imports Sydatra.Data
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries

''' <summary>Represents a Query/View pair to be ran.</summary>
Friend Class ReportView

#Region "Internal Fields"

	''' <summary>Contains the identifier of the view.</summary>
	Friend Property ViewID As String

#End Region

#Region "Private Properties"

	''' <summary>Resolves an integer Id for a List Extension.</summary>
	Private Property ExtID As Integer?

	''' <summary>
	''' Only valid when IsExt is true, because ExtID.Value fails on Nothing; for example, ExtID 7
	''' gives "d0ext7_Metadata_RowId".
	''' </summary>
	Private ReadOnly Property ExtRowID As String
		Get
			Return String.Format("d0ext{0}_Metadata_RowId", ExtID.Value)
		End Get
	End Property

	Private ReadOnly Property IsExt As Boolean
		Get
			Return ExtID IsNot Nothing
		End Get
	End Property

	''' <summary>
	'''   Indicates the view's query is file
	'''   based and we need to iterate over ancestors.
	''' </summary>
	Private Property IsFileBased As Boolean

	Private Property State As ReportViewState

#End Region

#Region "Friend Methods - Constructors"

	Protected Sub New()

	End Sub

	''' <summary>Resolves the Query to be used for the Report.</summary>
	''' <param name="viewID">Serialized Query.</param>
	''' <param name="extID">Serialized Extension. May be null or empty.</param>
	''' <exception cref="ArgumentException">viewID is null or empty.</exception>
	Friend Sub New(viewID As String, extID As String)
		Init(viewID, extID)
	End Sub

	''' <summary>
	''' The extension is checked before the view, and either lookup failing throws ReportException;
	''' a blank extID leaves ExtID Nothing, so IsExt stays false.
	''' </summary>
	Protected Sub Init(viewID As String, extID As String)
		Me.ViewID = viewID

		If Not String.IsNullOrWhiteSpace(extID) Then
			Dim ext As Extension = Entities.ElementWithCustomId(Of Extension, Integer).Load(extID)

			If ext Is Nothing Then _
				Throw New ReportException("Extension '" & extID & "' not found!")

			If Not ext.IsList Then _
				Throw New ReportException("Extension '" & extID & "' is not a List Data Extension!")

			Me.ExtID = ext.Id
		End If

		Dim [view] As View = Entities.ElementWithCustomId(Of View, Integer).Load(viewID)

		If [view] Is Nothing Then
			Throw New ReportException("View '{0}' not found!", viewID)
		End If

		IsFileBased = [view].Template.IsFileBased

		State = New ReportViewState([view])

	End Sub

	Friend Function Execute(ctx As ReportContext, maxResults As Integer) As List(Of Result)
		Dim q As Query = State.CreateQuery()

		' The key column must exist, because its index is read from every result row below.
		Dim colId As Integer = q.Columns.IndexOf("ObjectId")
		If colId < 0 Then _
			Throw New ReportException("Key column '{0}' not found!", "ObjectId")

		' Filters and the extension column are added before the query runs, so the extension row
		' column is part of the output.
		If ctx.EntID IsNot Nothing Then AddContext(q, ctx.EntID)
		If IsExt Then AddExtRowID(q)

		Dim output As QueryResult = q.Execute(0, maxResults)

		ctx.MaxRows = maxResults
		ctx.RowCount = output.Rows.Count

		' A full page means more rows may exist, so a separate count is run; for example, with
		' maxResults 50, getting 50 rows triggers GetRowCount, while 30 rows gives RowTotal 30,
		' and a maxResults of 0 always uses the row count.
		If ctx.MaxRows > 0 AndAlso ctx.RowCount >= ctx.MaxRows Then
			ctx.RowTotal = q.GetRowCount()
		Else
			ctx.RowTotal = ctx.RowCount
		End If

		Dim res As New List(Of Result)

		If IsExt Then
			' Looked up here, after AddExtRowID has appended the column.
			Dim rowCol As Integer = q.Columns.IndexOf(ExtRowID)

			For Each row In output.Rows
				Dim ent As Integer = row(colId)
				Dim rowID As Integer = row(rowCol)

				res.Add(New Result(ent, rowID))
			Next row

		Else
			For Each row In output.Rows
				Dim ent As Integer = row(colId)

				res.Add(New Result(ent))
			Next row
		End If

		Return res
	End Function

#End Region

#Region "Public Types"

	''' <summary>Resolves the results of a View Query</summary>
	Friend NotInheritable Class Result
		Friend Property EntID As Integer
		Friend Property RowID As Integer?

		Friend Sub New(entID As Integer, Optional rowID As Integer? = Nothing)
			Me.EntID = entID
			Me.RowID = rowID
		End Sub
	End Class

#End Region

#Region "Private Methods"

	''' <summary>
	''' An extension view is limited to the entity itself, and a file based view also includes its
	''' descendants; otherwise only descendants match. A filter name the palette lacks throws
	''' ReportException.
	''' </summary>
	Private Sub AddContext(q As Query, entID As Integer)
		Dim name As String

		If IsExt Then
			name = "EntityOnly"
		ElseIf IsFileBased Then
			name = "EntityAndDescendants"
		Else
			name = "DescendantsOnly"
		End If

		Dim filt As ContextFilterFactory = q.Palette.Filter(name)

		If filt Is Nothing Then
			Throw New ReportException("Context Filter '{0}' not found!", name)
		End If

		q.Filters.Add(filt.CreateFilter("entityId", entID))
	End Sub

	''' <summary>
	''' The NotNull filter keeps only entities that have an extension row, so every result gets a
	''' RowID.
	''' </summary>
	Private Sub AddExtRowID(q As Query)
		Dim col As QueryColumn = q.Palette.Column(ExtRowID)

		If col Is Nothing Then
			Throw New ReportException("Column '{0}' not found!", ExtRowID)
		End If

		q.Columns.Add(col)
		q.Filters.Add(
			col.CreateFilter(FilterOperator.NotNull, Nothing)
		)
	End Sub

#End Region

End Class

''' <summary>
''' Holds the view and its palette, so repeated queries reuse a palette that is loaded at most once.
''' </summary>
Friend Class ReportViewState

#Region "Private Fields"

	''' <summary>The <see cref="View"/> this state is derived from.</summary>
	Private ReadOnly View As View

	''' <summary>Stores the palette.</summary>
	Private Palette As QueryPalette

#End Region

	Friend Sub New(view As View)
		Me.View = view
	End Sub

#Region "Methods"

	Friend Function CreateQuery() As Query
		Return View.CreateQuery(LoadPalette(), True, True)
	End Function

#End Region

#Region "Private Methods"

	''' <summary>
	''' The palette is loaded on first use and cached in the field from then on.
	''' </summary>
	Private Function LoadPalette() As QueryPalette
		If Palette Is Nothing Then _
			Palette = View.LoadPalette()

		Return Palette
	End Function

#End Region

End Class
