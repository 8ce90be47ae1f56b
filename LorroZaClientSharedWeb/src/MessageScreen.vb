' Message-screen results that carry a MessageData model. Three of them render fixed views under
' the Shared area (full page, iframe and Ajax fragment), and one hands the request over on the
' server. The handover sends the message fields as URL-encoded headers on a POST transfer, and
' FromHttpHeaders reads them back on the receiving side.
Imports System.Collections.Specialized
Imports System.Web.Mvc
Imports System.Web
Imports Sydatra.Client.Environment

Public Class MessageScreenIFrameResult
	Inherits System.Web.Mvc.ViewResult

	Public Sub New(data As MessageData)
		Me.ViewData = New ViewDataDictionary(data)
	End Sub

	Public Overrides Sub ExecuteResult(context As System.Web.Mvc.ControllerContext)
		' The name is set at execution time, so this path replaces any view name assigned earlier.
		Me.ViewName = "~/Areas/Shared/Views/Shared/MessageIFrame.vbhtml"
		MyBase.ExecuteResult(context)
	End Sub
End Class

Public Class MessageScreenHtmlResult
	Inherits System.Web.Mvc.ViewResult

	Public Sub New(data As MessageData)
		Me.ViewData = New ViewDataDictionary(data)
	End Sub

	Public Overrides Sub ExecuteResult(context As System.Web.Mvc.ControllerContext)
		Me.ViewName = "~/Areas/Shared/Views/Shared/MessageAjax.vbhtml"
		MyBase.ExecuteResult(context)
	End Sub
End Class

Public Class MessageScreenRedirectResult
	Inherits System.Web.Mvc.ActionResult

	Private _data As MessageData = Nothing

	Public Sub New(data As MessageData)
		_data = data
	End Sub

	Public ReadOnly Property Url() As String
		Get
			Return ClientEnvironment.ResolveUrl("~/Shared/Messaging/Message")
		End Get
	End Property

	Public Overrides Sub ExecuteResult(context As System.Web.Mvc.ControllerContext)
		' TransferRequest runs the request again in-process at the messaging URL as a POST,
		' keeping form data and adding the message fields as headers instead of redirecting the
		' browser.
		context.HttpContext.Server.TransferRequest(Me.Url, True, "POST", MessageDataUtility.ToNameValueCollection(_data))
	End Sub
End Class

Public Class MessageDataUtility

	Private Const MESSAGE_SCREEN_DATA As String = "MESSAGE_SCREEN_DATA"

	Private Const HTTP_HEADER_TITLE As String = "Message-Screen-Title"
	Private Const HTTP_HEADER_TEXT As String = "Message-Screen-Text"
	Private Const HTTP_HEADER_ICON As String = "Message-Screen-Icon"
	Private Const HTTP_HEADER_TAGLINE As String = "Message-Screen-Tagline"

	''' <summary>
	''' Arguments follow MessageData's constructor order (icon, tagline, title, text), which is not
	''' the header order used by ToNameValueCollection.
	''' </summary>
	Public Shared Function FromHttpHeaders(request As HttpRequestBase) As MessageData
		Return New MessageData(HttpUtility.UrlDecode(request.Headers(HTTP_HEADER_ICON)),
								   HttpUtility.UrlDecode(request.Headers(HTTP_HEADER_TAGLINE)),
								   HttpUtility.UrlDecode(request.Headers(HTTP_HEADER_TITLE)),
								   HttpUtility.UrlDecode(request.Headers(HTTP_HEADER_TEXT)))
	End Function

	''' <summary>
	''' Values are URL-encoded so any text fits in a header: "Saved &amp; closed" becomes
	''' "Saved+%26+closed", and UrlDecode restores it.
	''' </summary>
	Public Shared Function ToNameValueCollection(data As MessageData) As NameValueCollection
		Return New NameValueCollection() From {
		   {HTTP_HEADER_TITLE, HttpUtility.UrlEncode(data.Title)},
		   {HTTP_HEADER_TEXT, HttpUtility.UrlEncode(data.Message)},
		   {HTTP_HEADER_ICON, HttpUtility.UrlEncode(data.Icon)},
		   {HTTP_HEADER_TAGLINE, HttpUtility.UrlEncode(data.Tagline)}}
	End Function
End Class

Public Class MessageScreenViewResult
	Inherits System.Web.Mvc.ViewResult

	Public Sub New(data As MessageData)
		Me.ViewData = New ViewDataDictionary(data)
	End Sub

	Public Overrides Sub ExecuteResult(context As System.Web.Mvc.ControllerContext)
		Me.ViewName = "~/Areas/Shared/Views/Shared/Message.vbhtml"
		MyBase.ExecuteResult(context)
	End Sub
End Class
