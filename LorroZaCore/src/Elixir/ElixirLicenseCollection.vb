' Packs a list of product licenses into one encrypted string and back. Encode serializes the list
' to JSON and encrypts it with a key read once by the shared constructor; Decode decrypts and then
' deserializes, so text decodes only with that same key.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Security
Imports Newtonsoft.Json
Imports System.Xml.Linq

Namespace Elixir

	<CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="ProductLicenseCollection", ItemName:="Item")> _
	Public NotInheritable Class ElixirLicenseCollection
		Inherits List(Of ElixirLicense)

#Region "Class Variables"

		Private Shared ReadOnly SALT As String

#End Region

#Region "Class Constructor"

		Shared Sub New()

			Dim builder As New XElement("salt")

			builder.Add(New XCData("
LICENSE_SALT_PLACEHOLDER
"))

			' Trim drops the line breaks around the CDATA text, so they never become part of the
			' key.
			SALT = builder.Value.Trim()

		End Sub

#End Region

#Region "Constructors"

		Public Sub New()
		End Sub

		Public Sub New(items As IEnumerable(Of ElixirLicense))

			MyBase.New(items)

		End Sub

#End Region

#Region "Public Methods"

		Public Function Encode() As String

			Return Crypto.Encrypt(JsonConvert.SerializeObject(Me), SALT)

		End Function

		Public Shared Function Decode(text As String) As ElixirLicenseCollection

			Return JsonConvert.DeserializeObject(Of ElixirLicenseCollection)(Crypto.Decrypt(text, SALT))

		End Function

#End Region

	End Class

End Namespace
