Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Schema
Imports Sydatra.Core.Licensing

Public Class LicensingTests

    ''' <summary>
    ''' A fixed product id, placed in the product element of LicenseXml so that every run builds the
    ''' same document.
    ''' </summary>
    Private Shared ReadOnly ProductID As New Guid("6f1c2d8e-4b0a-4c55-9e61-0d3a7b2f9c10")

    ''' <summary>
    ''' An unsigned license document that both tests share. The second test removes its client
    ''' element to make it invalid; the first keeps it whole and only adds a signature.
    ''' </summary>
    Private Shared ReadOnly LicenseXml As String =
        <license>
            <issued>2020-01-01T00:00:00</issued>
            <expiration>2099-01-01T00:00:00</expiration>
            <client id="client"/>
            <instance id="instance"/>
            <product id=<%= ProductID %> name="Test">
                <property name="max-users" value="unlimited"/>
            </product>
        </license>.ToString()

    <Fact>
    Public Sub LicenseSignedWithAnotherKeyIsRefused()
        ' SignedXml computes the digest over the document as loaded. If whitespace were dropped on
        ' load, the text checked later would differ from the text that was signed.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(LicenseXml)
        ' The key is a fresh random 2048-bit RSA key made here, so the signature is well formed
        ' but is made with a key no one else has.
        Using key As New RSACryptoServiceProvider(2048)
            Dim signed As New SignedXml(doc) With {.SigningKey = key}
            ' An empty URI references the whole document. The enveloped transform leaves the
            ' Signature element out of the digest, which is needed because that element is
            ' appended inside the very document it signs.
            Dim ref As New Reference("")
            ref.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            signed.AddReference(ref)
            signed.ComputeSignature()
            ' GetXml returns an element owned by another XmlDocument, so it must be imported
            ' before it can be appended here.
            doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), True))
        End Using

        Assert.Throws(Of LicenseException)(Function() License.Create(doc.OuterXml))
    End Sub

    <Fact>
    Public Sub DocumentThatIsNoLicenseIsRefusedBeforeSigning()
        ' The same document without its client element is expected to fail schema validation,
        ' before any signature is looked at.
        Dim doc As XDocument = XDocument.Parse(LicenseXml)
        doc.Root.Element("client").Remove()

        Assert.Throws(Of XmlSchemaValidationException)(Sub() SchemaValidator.Validate(doc))
    End Sub

End Class
