Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace Licensing

    ''' <summary>
    ''' A signed licence document: the product it licenses, with its databases, hosts and
    ''' properties, the client and instance it was issued to, and its dates.
    ''' </summary>
    ''' <remarks>
    ''' A licence is only created from a document whose schema is valid and whose XML signature
    ''' verifies against the RSA key held in the key container that licences are signed with
    ''' (XML_SIGNATURE, see the sign-license rule). Without that key no licence is created.
    ''' </remarks>
    Public NotInheritable Class License

        ''' <summary>
        ''' The key container that licences are signed with.
        ''' </summary>
        Private Const KEY_CONTAINER As String = "XML_SIGNATURE"

        Public ReadOnly Property Product As LicensedProduct
        Public ReadOnly Property Client As Holder
        Public ReadOnly Property Instance As Holder
        Public ReadOnly Property Issued As Date
        ''' <summary>
        ''' Nothing when the licence never expires.
        ''' </summary>
        Public ReadOnly Property Expiration As Date?

        ''' <summary>
        ''' A licence with no expiration never expires; the check is against local time.
        ''' </summary>
        Public ReadOnly Property IsExpired As Boolean
            Get
                Return Expiration.HasValue AndAlso Expiration.Value < Date.Now
            End Get
        End Property

        ''' <summary>
        ''' Reads a licence from its document, after checking its schema and its signature.
        ''' </summary>
        ''' <exception cref="LicenseException">The signature is missing or does not verify.</exception>
        Public Sub New(doc As XDocument)
            SchemaValidator.Validate(doc)
            Verify(doc)

            Dim root As XElement = doc.Root
            Issued = ReadDate(root.Element("issued"))
            If root.Element("expiration") IsNot Nothing Then Expiration = ReadDate(root.Element("expiration"))
            Client = New Holder(root.Element("client"))
            Instance = New Holder(root.Element("instance"))
            Product = New LicensedProduct(root.Element("product"))
        End Sub

        ''' <summary>
        ''' Creates a licence from its XML text.
        ''' </summary>
        Public Shared Function Create(xml As String) As License
            Return New License(XDocument.Parse(xml, LoadOptions.PreserveWhitespace))
        End Function

        ''' <summary>
        ''' Reads a licence from its XML text without applying it to its product, to see which
        ''' product it is for. The same checks as <see cref="Create"/> apply.
        ''' </summary>
        Public Shared Function Inspect(xml As String) As License
            Return Create(xml)
        End Function

        Private Shared Function ReadDate(element As XElement) As Date
            Return XmlConvert.ToDateTime(element.Value, XmlDateTimeSerializationMode.Local)
        End Function

        ''' <summary>
        ''' Checks that the document carries a signature of the whole document that verifies
        ''' against the licence key. A machine without the key container verifies nothing.
        ''' </summary>
        Private Shared Sub Verify(doc As XDocument)
            Dim xml As New XmlDocument With {.PreserveWhitespace = True}
            Using reader As XmlReader = doc.CreateReader()
                xml.Load(reader)
            End Using

            Dim nodes As XmlNodeList = xml.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
            If nodes.Count <> 1 Then Throw New LicenseException("The license is not signed.")

            Dim signed As New SignedXml(xml)
            signed.LoadXml(DirectCast(nodes(0), XmlElement))
            ' Only a signature over the whole document (reference URI "") stands for the licence.
            If signed.SignedInfo.References.Cast(Of Reference)().Any(Function(r) r.Uri <> "") Then
                Throw New LicenseException("The license signature does not cover the license.")
            End If

            Dim valid As Boolean
            Try
                Dim params As New CspParameters With {.KeyContainerName = KEY_CONTAINER, .Flags = CspProviderFlags.UseExistingKey}
                Using key As New RSACryptoServiceProvider(params)
                    valid = signed.CheckSignature(key)
                End Using
            Catch ex As CryptographicException
                Throw New LicenseException(ex, "The license signature cannot be verified: {0}", ex.Message)
            End Try
            If Not valid Then Throw New LicenseException("The license signature is not valid.")
        End Sub

        ''' <summary>
        ''' The client or the instance that a licence was issued to.
        ''' </summary>
        Public NotInheritable Class Holder

            Public ReadOnly Property ID As String

            Friend Sub New(element As XElement)
                ID = element.Attribute("id").Value
            End Sub

        End Class

        ''' <summary>
        ''' The product as the licence names it, with the databases and hosts it may run on (none
        ''' listed means any) and its licensed properties.
        ''' </summary>
        Public NotInheritable Class LicensedProduct

            Public ReadOnly Property ID As Guid
            Public ReadOnly Property Name As String
            Public ReadOnly Property Databases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Public ReadOnly Property Hosts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Public ReadOnly Property Properties As New PropertyCollection()

            Friend Sub New(element As XElement)
                ID = New Guid(element.Attribute("id").Value)
                Name = element.Attribute("name").Value
                For Each db As XElement In element.Elements("database")
                    Databases.Add(db.Value.Trim())
                Next
                For Each host As XElement In element.Elements("host")
                    Hosts.Add(host.Value.Trim())
                Next
                For Each prop As XElement In element.Elements("property")
                    Properties.Add(New [Property](prop.Attribute("name").Value, prop.Attribute("value").Value))
                Next
            End Sub

        End Class

        ''' <summary>
        ''' The licensed properties by name; a name the licence does not hold reads as Nothing.
        ''' </summary>
        Public NotInheritable Class PropertyCollection
            Inherits ObjectModel.KeyedCollection(Of String, [Property])

            Friend Sub New()
                MyBase.New(StringComparer.OrdinalIgnoreCase)
            End Sub

            Default Public Overloads ReadOnly Property Item(name As String) As [Property]
                Get
                    Return If(Contains(name), MyBase.Item(name), Nothing)
                End Get
            End Property

            Protected Overrides Function GetKeyForItem(item As [Property]) As String
                Return item.Name
            End Function

        End Class

        ''' <summary>
        ''' A licensed property such as max-users: a number, "unlimited", true or false.
        ''' </summary>
        Public NotInheritable Class [Property]

            Public ReadOnly Property Name As String
            Public ReadOnly Property Value As String

            Friend Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value.Trim()
            End Sub

            Public ReadOnly Property IsUnlimited As Boolean
                Get
                    Return String.Equals(Value, "unlimited", StringComparison.OrdinalIgnoreCase)
                End Get
            End Property

            ''' <summary>
            ''' Nothing when the value is not a whole number.
            ''' </summary>
            Public ReadOnly Property IntegerValue As Integer?
                Get
                    Dim result As Integer
                    Return If(Integer.TryParse(Value, result), result, New Integer?())
                End Get
            End Property

            ''' <summary>
            ''' Nothing when the value is not true or false.
            ''' </summary>
            Public ReadOnly Property BooleanValue As Boolean?
                Get
                    Dim result As Boolean
                    Return If(Boolean.TryParse(Value, result), result, New Boolean?())
                End Get
            End Property

        End Class

    End Class

End Namespace
