' Describes one mail attachment as either inline text or a file path, in a data-contract form that
' can be stored. ToAttachment turns it into a System.Net.Mail attachment only when the mail is
' built. MailAttachments is a list of these that round-trips through XML. In that round trip, an
' empty or missing list and blank XML map onto each other.
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.Serialization
Imports Sydatra.Core.Internals

Namespace Notifications

<DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core")> _
Public NotInheritable Class MailAttachment

	#Region " Properties "

	<DataMember(Order:=1)> _
	Public Property Name As String

	<DataMember(Order:=2, EmitDefaultValue:=False)> _
	Public Property Content As String

	<DataMember(Order:=3, EmitDefaultValue:=False)> _
	Public Property FilePath As String

	<DataMember(Order:=4, EmitDefaultValue:=False)> _
	Public Property MediaType As String

	#End Region

	#Region " Shared Methods "

	''' <summary>
	''' Both name and content must be non-blank, because inline text with no name cannot form an
	''' attachment.
	''' </summary>
	Public Shared Function CreateContent(name As String, content As String, mediaType As String) As MailAttachment

		If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentNullException(NameOf(name))
		If String.IsNullOrWhiteSpace(content) Then Throw New ArgumentNullException(NameOf(content))

		Return New MailAttachment With {
			.Name = name,
			.Content = content,
			.MediaType = mediaType
		}

	End Function

	Public Shared Function CreateFile(name As String, filePath As String, mediaType As String) As MailAttachment

		If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))
		' A blank name falls back to the file name, so "C:\docs\report.pdf" becomes "report.pdf".
		If String.IsNullOrWhiteSpace(name) Then name = System.IO.Path.GetFileName(filePath)

		Return New MailAttachment With {
			.Name = name,
			.FilePath = filePath,
			.MediaType = mediaType
		}

	End Function

	#End Region

	#Region " Public Methods "

	Public Function ToAttachment() As Attachment

		' Inline content wins whenever it is non-blank, and FilePath is ignored in that case.
		If Not String.IsNullOrWhiteSpace(Content) Then
			Return Attachment.CreateAttachmentFromString(Content, Name, System.Text.Encoding.UTF8, MediaType)
		End If

		Try
			' The file is opened read-only, and the stream stays open until the returned
			' Attachment is disposed.
			Return New Attachment(New FileStream(FilePath, FileMode.Open, FileAccess.Read), Name, MediaType)
		Catch ex As FileNotFoundException
			' Rewraps the exception with the attachment name and path, keeping the original as the
			' inner exception.
			Throw New FileNotFoundException($"Attachment not found: {Name}{vbCrLf}Path: {FilePath}", ex)
		End Try

	End Function

	#End Region

End Class

<CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core", Name:="Attachments", ItemName:="Attachment")> _
Public NotInheritable Class MailAttachments
	Inherits List(Of MailAttachment)

	#Region " Constructors "

	Public Sub New()
		MyBase.New
	End Sub


	Public Sub New(ByVal items As IEnumerable(Of MailAttachment))
		MyBase.New(items)
	End Sub

	#End Region

	#Region " Public Shared Methods "

	Public Shared Shadows Function FromXML(ByVal xml As String) As MailAttachments
		' Blank input yields an empty collection rather than Nothing.
		If String.IsNullOrWhiteSpace(xml) Then Return New MailAttachments
		Return ContractSerializer.FromXML(Of MailAttachments)(xml)
	End Function


	Public Shared Shadows Function ToXML(ByVal obj As MailAttachments) As String
		' A null or empty list serializes to Nothing, which FromXML turns back into an empty
		' collection.
		If (obj Is Nothing) Then Return Nothing
		If (obj.Count = 0) Then Return Nothing
		Return ContractSerializer.ToXML(obj, False)
	End Function

	#End Region

End Class

End Namespace
