Imports System.Text
Imports Sydatra
Imports Sydatra.Data
Imports LorroZa.Core.DataTags
Imports System.Xml

'<report>
'	<layout>
'		<section view="2">
'			<![CDATA[
'			]]>
'			<section view="4">
'				<![CDATA[
'				]]>
'				<section view="3">
'					<![CDATA[
'					]]>
'				</section>
'			</section>
'			<![CDATA[
'			]]>
'		</section>
'	</layout>
'	<views>
'		<view id="2"/>
'		<view id="3"/>
'		<view id="4" ext="1" />
'	</views>
'</report>

''' <summary>Represents a generation context.</summary>
Friend Class XmlReportContext
	Inherits ReportContext

#Region "Private Fields"

	''' <summary>Tracks the calls to ClearSession().</summary>
	Private Calls As Integer = 0

#End Region

#Region "Internal Properties"

	''' <summary>The report generator.</summary>
	Friend ReadOnly Property Processor As XmlReportProcessor

#End Region

#Region "Internal Methods"

	''' <summary>
	''' The base context takes only the entity and row; the processor is the one link every
	''' nested context shares.
	''' </summary>
	Friend Sub New(proc As XmlReportProcessor, entID As Integer?, Optional rowID As Integer = 0)
		MyBase.New(entID, rowID)

		Me.Processor = proc
	End Sub

	Friend Sub New(ctx As XmlReportContext, entID As Integer?, Optional rowID As Integer = 0)
		MyBase.New(entID, rowID)

		Me.Processor = ctx.Processor
	End Sub

	''' <summary>Replaces a single URL with its string representation.</summary>
	''' <param name="url">Data Tag URL.</param>
	Friend Function ReplaceTag(url As String) As String
		' Counting applies per context instance, and each result row gets a new context.
		ClearSession()

		Return Processor.Session.GetString(url, EntID, RowID, False, Nothing)
	End Function

	''' <summary>Replaces all URL in the text with their string representation.</summary>
	''' <param name="txt">Text to replace.</param>
	Friend Function ReplaceTags(txt As String) As String
		ClearSession()

		Return Processor.Session.ReplaceTags(txt, EntID, RowID, Nothing)
	End Function

	''' <summary>
	''' Called after a section's rows are rendered. Tags inside those rows still see the
	''' previous section's counts, while text after the section sees this one's.
	''' </summary>
	Friend Sub ViewTagUpdate()
		Processor.MaxRows = MaxRows
		Processor.RowCount = RowCount
		Processor.RowTotal = RowTotal
	End Sub

#End Region

#Region "Private Methods"

	''' <summary>
	''' Clears the shared current session before the 202nd call on this context, then every 201
	''' calls after that. A context used fewer than 202 times never clears it.
	''' </summary>
	Private Sub ClearSession()
		If Calls > 200 Then
			SessionManager.GetCurrentSession().Clear()
			Calls = 0
		End If

		Calls += 1
	End Sub

#End Region

End Class

''' <summary>Handles reports defined by rpt.xml.</summary>
Public NotInheritable Class XmlReportProcessor
	Inherits DataHandler

#Region "Private Fields"

	''' <summary>
	''' Defaults, replaced by the template's &lt;break&gt; and &lt;empty&gt; elements when
	''' present.
	''' </summary>
	Private Break As String = "<br/>"
	Private Empty As String = "&nbsp;"
	Private ReadOnly Sections As New List(Of XmlReportSection)
	Private ReadOnly Views As New Dictionary(Of String, ReportView)

#End Region

#Region "Internal Fields"

	''' <summary>Caches and converts tags.</summary>
	Friend ReadOnly Property Session As New DataTagSession(Me, Nothing, Nothing, Nothing)

	''' <summary>Indicates how many entities to include in the report.</summary>
	Friend MaxRows As Integer
	''' <summary>Indicates the number of entities processed into the report.</summary>
	Friend RowCount As Long
	''' <summary>Indicates the total number of entities that meet the condition.</summary>
	Friend RowTotal As Long

#End Region

#Region "Internal Properties"

	''' <summary>Resolves a View from the template, by its id.</summary>
	Default Friend ReadOnly Property View(id As String) As ReportView
		Get
			' Returns Nothing for an id not listed under <views>.
			Dim found As ReportView = Nothing
			Views.TryGetValue(id, found)

			Return found
		End Get
	End Property

#End Region

#Region "Constructors"

	Public Sub New(filePath As String)
		' Registers the "view" tag key so templates can show row limits, counts and warnings.
		Session.Register(New ViewHandler(Me))
		LoadTemplate(filePath)
	End Sub

	''' <summary>Creates a new report generator and loads the template.</summary>
	''' <param name="stream">Template stream.</param>
	Public Sub New(stream As IO.Stream)
		Session.Register(New ViewHandler(Me))
		LoadTemplate(stream)
	End Sub

#End Region

#Region "Public Methods"

	''' <summary>Generates the report.</summary>
	Public Function GenerateReport(Optional entId As Integer? = Nothing) As String
		' With no entId, top-level sections run without a context filter.
		Dim ctx As New XmlReportContext(Me, entId)

		Dim res As New StringBuilder()

		For Each sct As XmlReportSection In Sections
			res.Append(sct.GenerateSection(ctx))
		Next

		Return res.ToString()
	End Function

	''' <summary>Converts the object to a string.</summary>
	''' <param name="url">Url of Data Tag.</param>
	''' <param name="obj">Context being rendered.</param>
	''' <returns>The String representation of obj.</returns>
	Public Overrides Function Convert(url As DataTagURL, obj As Object) As String
		Dim Value As String = MyBase.Convert(url, obj)

		' Blank values render as the Empty markup rather than as nothing.
		If String.IsNullOrWhiteSpace(Value) Then
			Return Empty
		ElseIf Not url.HasParameter("nobreak") Then
			' CRLF is replaced first so it becomes one Break and not two. A lone LF also
			' becomes one Break; a lone CR is left as is.
			Value = Value.Replace(vbNewLine, Break).Replace(vbLf, Break)
		End If

		Return Value
	End Function

	Private Sub LoadTemplate(filePath As String)
		Try
			Using rdr As XmlReader = XmlReader.Create(filePath)
				ParseTemplate(XDocument.Load(rdr).Root)
			End Using
		Catch ex As ReportException
			Throw
		Catch e As Exception
			Throw New ReportException("Failed to load and/or parse the report template!", e)
		End Try
	End Sub


	''' <summary>Loads a report template.</summary>
	''' <param name="stream">Template stream.</param>
	Private Sub LoadTemplate(stream As IO.Stream)
		Try
			Using rdr As XmlReader = XmlReader.Create(stream)
				ParseTemplate(XDocument.Load(rdr).Root)
			End Using
		Catch ex As ReportException
			Throw
		Catch e As Exception
			Throw New ReportException("Failed to load and/or parse the report template!", e)
		End Try
	End Sub

#End Region

#Region "Private Methods"

	''' <summary>Parses a file based report.</summary>
	''' <param name="root">Report root.</param>
	Private Sub ParseTemplate(root As XElement)
		ParseBreak(root)
		ParseEmpty(root)
		' Views must be parsed before the layout, because each section looks up its view by id
		' while it is constructed.
		ParseViews(root)
		ParseLayout(root)
	End Sub

	Private Sub ParseBreak(root As XElement)
		Dim breakNode As XElement = root.Elements("break").FirstOrDefault()

		If breakNode IsNot Nothing Then
			Break = breakNode.Value
		End If
	End Sub

	Private Sub ParseEmpty(root As XElement)
		Dim emptyNode As XElement = root.Elements("empty").FirstOrDefault()

		If emptyNode IsNot Nothing Then
			Empty = emptyNode.Value
		End If
	End Sub

	Private Sub ParseLayout(root As XElement)
		' First() throws when there is no <layout>; LoadTemplate turns that into a
		' ReportException.
		Dim layout As XElement = root.Elements("layout").First()

		' Only CDATA blocks and <section> elements count; text, comments and other elements
		' are ignored.
		For Each node As XNode In layout.Nodes()
			If node.NodeType = XmlNodeType.CDATA Then
				Sections.Add(New XmlTextSection(DirectCast(node, XCData)))
			ElseIf node.NodeType = XmlNodeType.Element Then
				Dim nod As XElement = DirectCast(node, XElement)

				If nod.Name = "section" Then _
					Sections.Add(New XmlViewSection(nod, Me))
			End If
		Next
	End Sub

	Private Sub ParseViews(root As XElement)
		Dim viewsNode As XElement = root.Elements("views").FirstOrDefault()

		If viewsNode IsNot Nothing Then
			For Each viewNode As XElement In viewsNode.Elements("view")
				Dim vi As New XmlReportView(viewNode)
				' A repeated id replaces the earlier view.
				Me.Views(vi.ViewID) = vi
			Next
		End If
	End Sub

#End Region

#Region "Nested Types"

	''' <summary>Resolves view counts.</summary>
	Protected Class ViewHandler
		Inherits DataTagHandler

#Region "Private Fields"

		''' <summary>Stores the model.</summary>
		Private Info As XmlReportProcessor

#End Region

#Region "Protected Properties"

		''' <summary>Retrieves the list of keys.</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return New String() {"view"}
			End Get
		End Property

#End Region

#Region "Internal Constructors"

		''' <summary>Initializes a new instance of the ViewHandler class.</summary>
		Friend Sub New(info As XmlReportProcessor)

			Me.Info = info

		End Sub
#End Region

#Region "Public Methods"

		Public Overrides Function GetData(path As DataTagPath) As Object
			Select Case path.GetNextKey()
				Case "maxrows"
					' A limit of 0 means no limit.
					If Info.MaxRows = 0 Then
						Return "No Limit"
					Else
						Return Info.MaxRows
					End If

				Case "rowcount"
					Return Info.RowCount

				Case "rowtotal"
					Return Info.RowTotal

				Case "warning"
					' No warning when every matching row was returned or when there is no
					' limit.
					If Info.RowCount = Info.RowTotal OrElse Info.MaxRows = 0 Then
						Return Nothing
					Else
						Return String.Format("Warning: Export supports a maximum of {0} records.", Info.MaxRows)
					End If

				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

#End Region

	End Class

#End Region

End Class
