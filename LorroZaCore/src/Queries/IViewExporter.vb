Namespace Queries

	''' <summary>
	''' Defines the implementation details for any view exporter used
	''' by the applet to export the view. A module may implement this
	''' which paints the view.
	''' </summary>
	Public Interface IViewExporter
		''' <summary>
		''' Exports the filtered, grouped, sorted, and columns of the
		''' view state returning the data as a spreadsheet. The property
		''' value IsSpreadsheetML distinguishes between Excel and
		''' proprietary file formats.
		''' </summary>
		''' <param name="state">The state to export. Only entity view
		''' state columns are exported.</param>
		''' <param name="query">The query to apply to the export incuding
		''' grouping filters and sorts.</param>
		''' <param name="title">The title in the spreadsheet.</param>
		Function Export(
		  ByVal state As ViewState,
		  ByVal query As Query,
		  Optional ByVal title As String = Nothing) As System.IO.MemoryStream

	End Interface

End Namespace
