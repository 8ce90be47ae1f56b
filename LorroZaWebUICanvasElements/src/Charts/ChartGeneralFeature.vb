' Edits the chart's basic settings: query template, series type, stacking and title text. Load
' copies these from the target and its style, Save writes the same four back, and
' SetInitializationData fills the option lists for templates and series types.
' TemplateIsDocumentBased is derived from the chosen template on Load and is never saved.
Imports System.Web.Mvc.Html
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Services.Queries
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers


Namespace Charts

    ''' <summary>
    ''' Chart general editing tools
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.OverviewEditor")>
    <ResourceAssignment(GetType(CanvasRx), "Chart")>
    Public Class ChartGeneralFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        Public Property TitleText As String
        Public Property TemplateId As Integer

        ''' <summary>
        ''' This is computed from TemplateId against the query templates. Save does not write it, so
        ''' changing TemplateId after Load leaves it stale until the next Load.
        ''' </summary>
        Public Property TemplateIsDocumentBased As Boolean

        Public Property SeriesType As String

        Public Property TemplateList As New List(Of EditorListItem)
        Public Property SeriesTypeList As New List(Of Object)

        Public Property Stacked As Boolean

        ''' <summary>
        ''' Target, its Style, Style.ValueAxis and Style.Title must all be non-null, because none of
        ''' them is checked.
        ''' </summary>
        Public Overrides Sub Load()

            Me.TemplateId = MyBase.Target.TemplateId
            Me.SeriesType = MyBase.Target.SeriesType
            Me.Stacked = MyBase.Target.Style.ValueAxis.Stack
            Me.TitleText = MyBase.Target.Style.Title.Text
            ' This must come after TemplateId is set, because IsTemplateDocumentBased reads
            ' Me.TemplateId rather than the target.
            Me.TemplateIsDocumentBased = Me.IsTemplateDocumentBased()

        End Sub

        Public Overrides Sub Save()

            MyBase.Target.TemplateId = Me.TemplateId
            MyBase.Target.SeriesType = Me.SeriesType
            MyBase.Target.Style.ValueAxis.Stack = Me.Stacked
            MyBase.Target.Style.Title.Text = Me.TitleText

        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            Call Me.AddTemplatesList(data)
            Call Me.AddSeriesTypeList(data)
        End Sub

        ''' <summary>
        ''' Clears the list first so repeated initialization does not duplicate entries, then adds
        ''' one item per query template with its Name as the text and its Id as the value.
        ''' </summary>
        Private Sub AddTemplatesList(data As Dictionary(Of String, Object))

            Me.TemplateList.Clear()

            For Each template As Services.Queries.TemplateDTO In Me.GetQueryTemplates

                Me.TemplateList.Add(New EditorListItem(template.Name, template.Id))

            Next

        End Sub

        Private Sub AddSeriesTypeList(data As Dictionary(Of String, Object))

            ' Each entry is an anonymous object with a display name, a lowercase value and an icon
            ' file name. The list is rebuilt from scratch on each call.
            Me.SeriesTypeList.Clear()
            Me.SeriesTypeList.Add(New With {
                                          .name = "Area",
                                          .value = "area",
                                          .image = "chart_area.png"
                                                })
            Me.SeriesTypeList.Add(New With {
                                          .name = "Bar",
                                          .value = "bar",
                                          .image = "chart_bar.png"
                                          })
            Me.SeriesTypeList.Add(New With {
                                         .name = "Column",
                                         .value = "column",
                                         .image = "chart_column.png"
                                         })
            Me.SeriesTypeList.Add(New With {
                                         .name = "Line",
                                         .value = "line",
                                         .image = "chart_line.png"
                                         })
            Me.SeriesTypeList.Add(New With {
                                         .name = "Pie",
                                         .value = "pie",
                                         .image = "chart_pie.png"
                                         })
        End Sub

        ''' <summary>
        ''' Returns the IsDocumentBased flag of the first template whose Id equals TemplateId, or
        ''' False when no template matches. For example, it returns False when TemplateId is still 0
        ''' and no template has Id 0.
        ''' </summary>
        Private Function IsTemplateDocumentBased() As Boolean

            Dim isDocumentBased = False

            For Each template In Me.GetQueryTemplates()

                If template.Id = Me.TemplateId Then
                    isDocumentBased = template.IsDocumentBased
                    Exit For
                End If

            Next

            Return isDocumentBased

        End Function

    End Class

End Namespace
