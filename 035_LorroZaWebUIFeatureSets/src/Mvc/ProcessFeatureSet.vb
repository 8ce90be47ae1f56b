Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets.Modules

Namespace Mvc

    ''' <summary>
    ''' Runs the feature set engine on the target that an action receives, before the action: the
    ''' bound TargetContext, or a new one on the bound arbiter. The action reads the processed
    ''' context with GetProcessedContext.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False)>
    Public Class ProcessFeatureSet
        Inherits ActionFilterAttribute

        Private Const ITEMS_KEY As String = "ProcessFeatureSet.Context"

        ''' <summary>
        ''' What the engine does with the target: Load unless the action names another.
        ''' </summary>
        Public Property Action As FeatureSetEngineAction = FeatureSetEngineAction.Load

        ''' <summary>
        ''' Whether the features are validated as they are processed.
        ''' </summary>
        Public Property Validate As Boolean

        Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
            MyBase.OnActionExecuting(filterContext)
            Dim context = filterContext.ActionParameters.Values.OfType(Of TargetContext).FirstOrDefault
            If context Is Nothing Then
                Dim arbiter = filterContext.ActionParameters.Values.OfType(Of IArbiter).FirstOrDefault
                If arbiter IsNot Nothing Then context = New TargetContext(arbiter)
            End If
            filterContext.HttpContext.Items(ITEMS_KEY) = FeatureSetEngine.Process(context, Action, Validate)
        End Sub

        ''' <summary>
        ''' The context that the filter processed for the controller's current action.
        ''' </summary>
        Public Shared Function GetProcessedContext(controller As System.Web.Mvc.ControllerBase) As TargetContext
            Return TryCast(controller.ControllerContext.HttpContext.Items(ITEMS_KEY), TargetContext)
        End Function

    End Class

End Namespace
