Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace Security

    ''' <summary>
    ''' Signs XML documents, such as licences (see the sign-license rule), with the RSA key held in
    ''' the XML_SIGNATURE key container. The key is never created here: a machine without the
    ''' container cannot sign.
    ''' </summary>
    Public Module XmlSignature

        Private Const KEY_CONTAINER As String = "XML_SIGNATURE"

        ''' <summary>
        ''' Appends an enveloped signature over the whole document (reference URI ""), the form
        ''' that License verifies.
        ''' </summary>
        Public Sub Sign(doc As XmlDocument)
            Dim params As New CspParameters With {.KeyContainerName = KEY_CONTAINER, .Flags = CspProviderFlags.UseExistingKey}
            Using key As New RSACryptoServiceProvider(params)
                Dim signed As New SignedXml(doc) With {.SigningKey = key}
                Dim ref As New Reference With {.Uri = ""}
                ref.AddTransform(New XmlDsigEnvelopedSignatureTransform())
                signed.AddReference(ref)
                signed.ComputeSignature()
                doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), True))
            End Using
        End Sub

    End Module

End Namespace
