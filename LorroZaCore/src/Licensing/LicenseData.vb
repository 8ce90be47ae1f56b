' Represents a stored license record keyed by a Guid. The key is exposed again as ProductID,
' alongside dates, status, message and raw byte content. The content is kept as bytes but read and
' written as UTF-8 text through GetStringContent and SetStringContent. Clear resets a record to a
' not-found state, and List loads records through a named query.
Imports Sydatra.Core.Licensing
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities

Namespace Licensing

Public Class LicenseData
	Inherits PersistableBase(Of LicenseData, Guid)

	#Region " Properties "

	''' <summary>
	''' ProductID and Id are the same value, so setting either one changes the other.
	''' </summary>
	Public Overridable Property ProductID As Guid
		Get
			Return Me.Id
		End Get
		Set(ByVal value As Guid)
			Me.Id = value
		End Set
	End Property

	Public Overridable Property ProductName As String
	Public Overridable Property Issued As Date?
	Public Overridable Property Expiration As Date?
	Public Overridable Property Status As LicenseStatus
	Public Overridable Property Message As String

	Protected Overridable Property Content As Byte()

	Public Overridable ReadOnly Property HasContent As Boolean
		Get
			Return (Me.Content IsNot Nothing)
		End Get
	End Property

	Public Overridable ReadOnly Property IsExpired As Boolean
		Get
			' A record with no expiration date never counts as expired, and the check uses local
			' time.
			If Not Expiration.HasValue Then Return False
			Return (Expiration.Value < Date.Now)
		End Get
	End Property

	#End Region

	#Region " Public Methods "

	Public Overridable Sub Clear()

		Me.Issued = Nothing
		Me.Expiration = Nothing
		Me.SetStringContent(Nothing)
		' Sets status to NotFound even if the record had valid content before the reset.
		Me.SetStatus(LicenseStatus.NotFound, "License not found.")

	End Sub

	Public Overridable Function GetStringContent() As String

		If Content Is Nothing Then Return Nothing
		Return Sydatra.Core.TextEncoding.UTF8.GetString(Me.Content)

	End Function

	Public Overridable Sub SetStringContent(content As String)

		' Blank or whitespace-only text is stored as Nothing, so HasContent then returns False.
		If String.IsNullOrWhiteSpace(content) Then
			Me.Content = Nothing
		Else
			Me.Content = Sydatra.Core.TextEncoding.UTF8.GetBytes(content)
		End If

	End Sub

	Public Overridable Sub SetStatus(status As LicenseStatus, Optional message As String = Nothing)

		Me.Status = status
		Me.Message = message

	End Sub

	#End Region

	#Region " Shared Methods "

	Public Shared Function List() As IEnumerable(Of LicenseData)

		Return GetQuery("LicenseData.List").List(Of LicenseData)()

	End Function

	#End Region

End Class

End Namespace
