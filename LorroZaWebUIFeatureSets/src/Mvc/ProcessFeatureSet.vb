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
            context = FeatureSetEngine.Process(context, Action, Validate)
            filterContext.HttpContext.Items(ITEMS_KEY) = context
            ' Validated, what the features found and the arbiter's service refused are answered as a rule violation is
            ' (HandleRuleViolation, ValidateModelState): status 400 with each one's key and message, a tagged violation's with
            ' its tags (a dialog's canvas-response, whose field errors are keyed by Guid: JsonNet writes them, JavaScriptSerializer
            ' refuses them), and the action does not run.
            If Validate Then
                Dim errors = GetErrors(context)
                If errors.Count > 0 Then
                    filterContext.HttpContext.Response.StatusCode = System.Net.HttpStatusCode.BadRequest
                    filterContext.HttpContext.Response.TrySkipIisCustomErrors = True
                    filterContext.Result = Sydatra.Client.Web.Serialization.JsonNetResult.GetResult(errors)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The request's validation violations, with their tags if any, then the arbiter's errors that no feature mapped to a violation.
        ''' </summary>
        Private Shared Function GetErrors(context As TargetContext) As List(Of Object)
            Dim errors As New List(Of Object)
            For Each violation In LorroZa.Web.RuleViolationManager.ValidationViolations
                If violation.Tags.Count = 0 Then
                    errors.Add(New With {.key = violation.Key, .message = violation.Message})
                Else
                    errors.Add(New With {.key = violation.Key, .message = violation.Message, .tags = violation.Tags})
                End If
            Next
            If context IsNot Nothing AndAlso context.Arbiter IsNot Nothing Then
                For Each [error] In context.Arbiter.Errors.Items.Where(Function(e) Not e.Handled)
                    errors.Add(New With {.key = String.Empty, .message = [error].ErrorMessage})
                Next
            End If
            Return errors
        End Function

        ''' <summary>
        ''' The context that the filter processed for the controller's current action.
        ''' </summary>
        Public Shared Function GetProcessedContext(controller As System.Web.Mvc.ControllerBase) As TargetContext
            Return TryCast(controller.ControllerContext.HttpContext.Items(ITEMS_KEY), TargetContext)
        End Function

    End Class

End Namespace
