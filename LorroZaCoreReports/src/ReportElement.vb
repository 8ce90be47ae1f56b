Imports System.Runtime.Serialization
Imports Sydatra.Logging
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Rules

''' <summary>
''' A canvas element that shows an HTML report: generated for the canvas's entity where its scope
''' is Entity, for none where it is Global, when the element's cached data is asked for.
''' </summary>
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")>
Public NotInheritable Class ReportElement
    Inherits CachedElement
    Implements IHasReportReference

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ReportElement)()

    <DataMember(Order:=1, EmitDefaultValue:=False)>
    Public Property ReportID As Integer?

    <DataMember(Order:=2)>
    Public Property Scope As ReportScope

    <DataMember(Order:=3)>
    Public Property UseTheme As Boolean

    ''' <summary>
    ''' Not stored: the report's name is read when the design loads, the entity, the HTML and the
    ''' report's values when the data is generated.
    ''' </summary>
    Public Property ReportName As String
    Public Property EntityID As Integer?
    Public Property Data As String
    Public Property Values As ReportValueCollection

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(id As Guid)
        MyBase.New(id)
    End Sub

    Public Function GetReportID() As Integer? Implements IHasReportReference.GetReportID
        Return ReportID
    End Function

    Public Overrides Sub LoadDesign()
        MyBase.LoadDesign()

        If ReportID Is Nothing Then Return
        Dim template = ReportTemplate.Load(ReportID.Value)
        If template Is Nothing Then
            AddError(ReportDTO.Error.ReportID, "Report not found.")
            Return
        End If
        ReportName = template.Name
    End Sub

    Public Overrides Sub LoadCachedData(ctx As ICanvasContext, values As ContextValueCollection)
        MyBase.LoadCachedData(ctx, values)
        EntityID = If(Scope = ReportScope.Entity, ctx.EntityID, Nothing)

        ' A failure is logged and recorded as an element error, as a chart's is.
        Try
            Dim template = ReportTemplate.Load(ReportID.Value)
            Dim report = DirectCast(ReportBase.CreateReport(template), IHtmlReport)
            report.SetContext(EntityID)
            report.SetContextValues(values)
            Data = report.GenerateReport()
            Me.Values = report.GetReportValues()
            CacheLastUpdated = Date.Now
        Catch ex As Exception
            Log.Error("Failed to generate report!", ex)
            AddError("Failed to generate report: {0}", ex.Message)
        End Try
    End Sub

End Class
