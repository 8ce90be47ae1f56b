' Three features edit a ColumnUIO. The view feature picks a view ID, from the column service when
' creating and from the target's stored properties otherwise, and writes it back under viewID. The
' records feature shows active and audit row counts from the column statistics, and only for
' existing columns. The tooltip feature copies tooltip text between the field and the target.
Imports System.Web.Mvc
Imports Sydatra.Client.Extensions
Imports Sydatra.Services
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Extensions


    <ResourceAssignment(GetType(Features), "ColumnView")>
    Public Class ColumnViewFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        <Order(1), ViewEditor()>
        Public Property ViewId As Integer

        ''' <summary>
        ''' On create, the column type's built-in view comes from the service. Otherwise the ID
        ''' stored under viewID on the target is used, or 0 when none is stored.
        ''' </summary>
        Public Overrides Sub Load()
            If Arbiter.IsCreateRequired Then
                LoadFromViewService()
            Else
                LoadFromTarget()
            End If
        End Sub

        Public Overrides Sub Save()
            Target.Properties.SetValue("viewID", ViewId)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.TypeID = "entity" OrElse Target.TypeID = "user"
        End Function

        Private Sub LoadFromViewService()
            Dim response As ServiceResponse(Of Integer?) = New ColumnServiceClient().GetBuiltInViewID(Target.TypeID)

            If response.HasError Then
                Arbiter.Errors.AddError(response.Error)
            Else
                ' Reads the key with .Value, so a successful lookup must return an ID.
                ViewId = response.Data.Value
            End If
        End Sub

        Private Sub LoadFromTarget()
            ViewId = Target.Properties.GetInteger("viewID", 0)
        End Sub

    End Class


    <ResourceAssignment(GetType(Features), "ColumnRecords")>
    Public Class ColumnRecordsFeature
        Inherits Feature(Of ColumnUIO)

        Private ReadOnly _columnService As IColumnService = New ColumnServiceClient

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        ''' <summary>
        ''' The class overrides no Save, so these counts are only filled from statistics and never
        ''' written back.
        ''' </summary>
        <Order(1), Lock, IntegerEditor()>
        Public Property Active As Long

        <Order(2), Lock, IntegerEditor()>
        Public Property Audit As Long

        Public Overrides Sub Load()
            Dim response As ServiceResponse(Of ColumnStatistics) = _columnService.GetStatistics(Target.ID.Value)

            If response.HasError Then
                Arbiter.Errors.AddError(response.Error)
            Else
                Active = response.Data.RowCount
                Audit = response.Data.RowCountAudit
            End If
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Statistics are looked up by the target's ID, so the feature is skipped while a
            ' record is still being created.
            Return Not Arbiter.IsCreateRequired
        End Function

    End Class


    Public Class ColumnToolTipFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        ''' <summary>
        ''' AllowHtml lets the MVC model binder accept markup in this value without request
        ''' validation rejecting it.
        ''' </summary>
        <AllowHtml()>
        Public Property ToolTip As String

        Public Overrides Sub Load()
            ToolTip = Target.Tooltip
        End Sub

        Public Overrides Sub Save()
            Target.Tooltip = ToolTip
        End Sub

    End Class


End Namespace
