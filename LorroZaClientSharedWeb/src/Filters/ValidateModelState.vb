Imports LorroZa.Web
Imports System
Imports System.Collections.Generic
Imports System.Web.Mvc

Namespace Filters
	''' <summary>
	''' Validates the model state, and if invalid it stops the action from being executed 
	''' and returns an error response code with error messages. Also attempts to catch
	''' RuleViolation exceptions and create a proper error  response from those
	''' </summary>
	Public Class ValidateModelState
		Inherits HandleExceptionBase

		Public Sub New()
		End Sub

		''' <summary>
		''' Only a RuleViolation carrying a non-blank key becomes a JSON 400 here. Any other
		''' exception, or a violation without a key, stays unhandled after the base handling.
		''' </summary>
		Public Overrides Sub OnException(filterContext As System.Web.Mvc.ExceptionContext)
			MyBase.OnException(filterContext)

			Dim ruleViolation = TryCast(filterContext.Exception, RuleViolation)
			If ruleViolation IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ruleViolation.Key) Then
				filterContext.Result = GetResult(filterContext, ruleViolation)
				filterContext.ExceptionHandled = True
			End If
		End Sub

		Public Overrides Sub OnActionExecuting(filterContext As System.Web.Mvc.ActionExecutingContext)
			Dim controller = filterContext.Controller
			If controller.ViewData.ModelState IsNot Nothing AndAlso Not controller.ViewData.ModelState.IsValid Then
				' Not valid, so we're stopping Action from executing and we're returning a HTTP 400 response
				filterContext.Result = GetResult(filterContext)
			End If
		End Sub

		''' <summary>
		''' The violation is added to model state before it is flattened, so the JSON lists it
		''' alongside any model errors already recorded.
		''' </summary>
		Public Function GetResult(context As System.Web.Mvc.ControllerContext, Optional exception As RuleViolation = Nothing) As System.Web.Mvc.ActionResult
			Dim json = New JsonResult()
			json.JsonRequestBehavior = JsonRequestBehavior.AllowGet

			If exception IsNot Nothing Then
				' If an exception was thrown we probably didn't add it yet to the state, so add it now
				context.Controller.ViewData.ModelState.AddModelError(exception.Key, exception.Message)
			End If

			json.Data = TransformModelStateErrors(context.Controller.ViewData.ModelState)
			' Return a BadRequest status code
			' In addition to holding any json response data, the return of a 400 status code also
			' may be used to indicate to endpoints and the browser that there is a problem with the 
			' data included in the request (e.g. disabling Ajax pagination in jqGrid).

			context.HttpContext.Response.StatusCode = System.Net.HttpStatusCode.BadRequest ' "Bad request. There's something wrong with the entities you sent."
			'// Prevent the iis custom error page to hijack the response
			context.HttpContext.Response.TrySkipIisCustomErrors = True

			Return json
		End Function

		''' <summary>
		''' Produces one {key, message} entry per error. A key with two errors gives two entries
		''' with the same key, and a valid model state gives an empty list.
		''' </summary>
		Private Function TransformModelStateErrors(modelState As System.Web.Mvc.ModelStateDictionary) As List(Of Object)


			Dim errors As New List(Of Object)()
			For Each key As String In modelState.Keys
				For Each e As ModelError In modelState(key).Errors
					errors.Add(New With {.key = key, .message = e.ErrorMessage})
				Next
			Next

			Return errors
		End Function
	End Class
End Namespace
