Imports System.Web
Imports Sydatra
Imports LorroZa.Client.Shared

Namespace Global.LorroZa.Web.Shared.Modules.Framework

	''' <summary>
	''' A class for storing information about the current web page
	''' </summary>
	Public Class CurrentPage

		Private m_title As String = Nothing

		Private Shared CURRENT_PAGE_KEY As String = "CurrentPage"

		''' <summary>
		''' A singleton for access to the single CurrentPage instance
		''' </summary>
		Public Shared ReadOnly Property Instance As CurrentPage
			Get
				' Items lives for one request only, so each request gets its own instance and
				' title. An active HttpContext is required.
				EnsureInstance()
				Return TryCast(HttpContext.Current.Items(CURRENT_PAGE_KEY), CurrentPage)
			End Get
		End Property

		''' <summary>
		''' Gets or sets the current page's title
		''' </summary>
		Public Property Title As String
			Get
				Return GetTitle()
			End Get
			Set(value As String)
				m_title = value
			End Set
		End Property

		''' <summary>
		''' Ensures there is only ever one CurrentPage instance per request
		''' </summary>
		Private Shared Sub EnsureInstance()
			If Not HttpContext.Current.Items.Contains(CURRENT_PAGE_KEY) Then HttpContext.Current.Items(CURRENT_PAGE_KEY) = New CurrentPage
		End Sub

		''' <summary>
		''' Gets the title for this page
		''' </summary>
		Private Function GetTitle() As String
			Dim _result As String = String.Empty
			' Only Nothing drops the suffix, so an empty title still yields "App > ". Example:
			' "Leads" gives "App > Leads".
			If m_title Is Nothing Then
				_result = ClientEnvironment.ApplicationName
			Else
				_result = $"{ClientEnvironment.ApplicationName} > {m_title}"
			End If
			Return _result
		End Function
	End Class

End Namespace
