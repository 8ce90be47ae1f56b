' Base for chart field features: lazily resolves the owning chart from the arbiter's "chart"
' attribute, and the field's column metadata through a query service call. Column depends on
' Chart, since the request combines the chart's anchor and template id with the target field's
' column id. Each result is cached once a lookup returns non-null, so later reads make no further
' calls.
Imports Newtonsoft.Json

Imports LorroZa.Services
Imports Sydatra.Services
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets

Namespace Charts

    Public Class FieldFeatureBase(Of T As Field)
        Inherits Feature(Of T)

#Region " Private Variables "

        ''' <summary>
        ''' Created in the constructor for each instance and used only by EnsureColumn for the
        ''' column lookup.
        ''' </summary>
        Private _queryService As IQueryService = Nothing
        Private _chart As Chart = Nothing
        Private _column As ColumnInfoDTO = Nothing

#End Region

#Region " Constructors "

        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)

            _queryService = New QueryServiceClient()

        End Sub

#End Region

#Region " Properties "

        <JsonIgnore()>
        Public ReadOnly Property Chart As Chart
            Get
                EnsureChart()
                Return _chart
            End Get
        End Property

        <JsonIgnore()>
        Public ReadOnly Property Column As ColumnInfoDTO
            Get
                EnsureColumn()
                Return _column
            End Get
        End Property

#End Region

#Region " Private Methods "

        Private Sub EnsureChart()
            If _chart Is Nothing Then

                ' A null result leaves _chart empty, so the attribute is read again on the next
                ' Chart access.
                _chart = Arbiter.Attributes.GetValue(Of Chart)("chart")
            End If
        End Sub

        Private Sub EnsureColumn()
            ' With no chart the column is never requested and Column returns Nothing.
            If _column Is Nothing AndAlso Not Chart Is Nothing Then

                Dim resp = _queryService.GetColumnInfo(New ColumnInfoRequest With {
                                                                    .Anchor = Chart.Anchor,
                                                                    .ColumnId = Target.ColumnId,
                                                                    .TemplateId = Chart.TemplateId
                                                                })
                ' A response without data is not cached, so the service is asked again on the next
                ' Column read.
                If Not resp.Data Is Nothing Then

                    _column = resp.Data
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace
