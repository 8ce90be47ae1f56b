''' <summary>
''' Immutable pair of a hub connection id and the user name recorded for it, created by HubUsers
''' whenever it snapshots its connections.
''' </summary>
Public Class HubUser

	Public Sub New(connectionId As String, userName As String)
		_connectionId = connectionId
		_userName = userName
	End Sub

	Private _connectionId As String = Nothing

	Public ReadOnly Property ConnectionId() As String
		Get
			Return _connectionId
		End Get
	End Property

	Private _userName As String = Nothing

	Public ReadOnly Property UserName() As String
		Get
			Return _userName
		End Get
	End Property

End Class
