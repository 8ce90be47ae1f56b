' Persisted report template entity that keeps its file content in a separately stored Blob and
' answers reference and listing questions through named queries. The listing methods fetch every
' enabled template and then filter in memory, by entity type or by whether the template counts as
' HTML. DeleteByEntityType detaches and disables templates instead of removing them.
' ReportReferenceCache calls GetReferencesFromCanvas to fill its entries.
Imports LorroZa.Core.Resources
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Reports
Imports System.IO
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports NHibernate

Namespace Reports
Public Class ReportTemplate
	Inherits ElementBase(Of ReportTemplate, Integer)
	
#Region "Properties"
	Public Overridable Property EntityTypeID As Integer?
	Public Overridable Property IsEnabled As Boolean
	Public Overridable Property IsThemed As Boolean
	Public Overridable Property ReportType As ReportType
	Public Overridable Property Script As Rules.RuleScript
	Public Overridable Property TemplateName As String
	
	Protected Overridable Property Blob As Blob
#End Region
	
#Region "Readonly Properties"
	Public Overridable ReadOnly Property IsHTML As Boolean
		Get
			' Either condition is enough; for example, a template named "invoice.XML" counts as
			' HTML whatever its ReportType, because the extension check ignores case.
			Return (Me.ReportType = LorroZa.Services.Reports.ReportType.HTML) _
				OrElse (Path.GetExtension(Me.TemplateName).Equals(".xml", StringComparison.OrdinalIgnoreCase))
		End Get
	End Property
#End Region
	
#Region "Constructors"
	Protected Sub New()
		MyBase.New
	End Sub
	Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
		MyBase.New(name, desc)
	End Sub
#End Region
	
#Region "Methods"
	Public Overridable Function GetContent() As Byte()
		Return If(Me.Blob Is Nothing, Nothing, Me.Blob.Content)
	End Function
	''' <summary>
	''' A Nothing argument deletes any existing Blob and drops the reference. The first non-null
	''' content creates a Blob, and later content overwrites the existing Blob's bytes.
	''' </summary>
	Public Overridable Sub SetContent(ByVal content As Byte())
		If (content Is Nothing) Then
			If Me.Blob IsNot Nothing Then
				Me.Blob.Delete()
				Me.Blob = Nothing
			End If
			Return
		End If
		If (Me.Blob Is Nothing) Then
			Me.Blob = New Blob(content)
		Else
			Me.Blob.Content = content
			' The Blob reference itself is unchanged here, so the template is marked changed
			' explicitly.
			Me.SetChanged
		End If
	End Sub
	Public Overridable Function GetReferencesFromCanvas() As CanvasReferenceCollection
		Dim query As IQuery
		query = GetQuery("ReportTemplate.GetReferencesFromCanvas") _
			.SetInt32("reportID", Me.Id)
		Dim items As IEnumerable(Of CanvasReferenceDTO)
		items = query.TransList(Of CanvasReferenceDTO)()
		Return New CanvasReferenceCollection(items)
	End Function
	Public Overridable Function IsReferenced() As Boolean
		Dim query As IQuery
		query = GetQuery("ReportTemplate.IsReferenced") _
			.SetInt32("reportID", Me.Id)
		' Only a result of exactly 1 gives True.
		Return query.Result(Of Integer)() = 1
	End Function
#End Region
	
#Region "Shared Methods"
	''' <summary>
	''' Templates tied to the entity type are kept. Their EntityTypeID is cleared and they are
	''' disabled, and a Nothing entType does nothing.
	''' </summary>
	Public Shared Sub DeleteByEntityType(ByVal entType As EntityType)
		'disable reports
		If entType IsNot Nothing Then
			For Each report As ReportTemplate In ListByType(entType)
				report.EntityTypeID = Nothing
				report.IsEnabled = False
			Next
		End If
	End Sub
	Public Shared Function List(ByVal entTypeID As Integer) As IEnumerable(Of ReportTemplate)
		' Templates without an entity type appear for every type; for example, entTypeID 5 returns
		' enabled templates with type 5 or with none.
		Return ListEnabled().Where(Function(item) (Not item.EntityTypeID.HasValue OrElse (item.EntityTypeID.Value = entTypeID)))
	End Function
	Public Shared Function ListHTML() As IEnumerable(Of ReportTemplate)
		Return ListEnabled().Where(Function(item) item.IsHTML)
	End Function
	Private Shared Function ListEnabled() As IEnumerable(Of ReportTemplate)
		Dim query As IQuery = GetQuery("ReportTemplate.ListEnabled")
		Return query.List(Of ReportTemplate)()
	End Function
	Private Shared Function ListByType(ByVal entType As EntityType) As IEnumerable(Of ReportTemplate)
		Dim query As IQuery = GetQuery("ReportTemplate.ListByType") _
			.SetInt32("id", entType.Id)
		Return query.List(Of ReportTemplate)()
	End Function
#End Region
	
End Class
End Namespace
