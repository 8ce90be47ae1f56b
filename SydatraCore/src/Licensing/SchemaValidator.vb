Imports System.Xml
Imports System.Xml.Schema

Namespace Licensing

    ''' <summary>
    ''' Checks a licence document against the licence schema, before it is signed and before it is
    ''' read.
    ''' </summary>
    Public NotInheritable Class SchemaValidator

        ''' <summary>
        ''' The licence schema: its dates, the client and instance it is issued to, and the product
        ''' with the databases and hosts it may run on and its properties, then the XML signature.
        ''' </summary>
        Private Shared ReadOnly Schemas As XmlSchemaSet = CreateSchemas(
            <xs:schema xmlns:xs="http://www.w3.org/2001/XMLSchema" elementFormDefault="qualified">
                <xs:simpleType name="guid">
                    <xs:restriction base="xs:string">
                        <xs:pattern value="[0-9a-fA-F]{8}-([0-9a-fA-F]{4}-){3}[0-9a-fA-F]{12}"/>
                    </xs:restriction>
                </xs:simpleType>
                <xs:complexType name="holder">
                    <xs:attribute name="id" type="xs:string" use="required"/>
                </xs:complexType>
                <xs:element name="license">
                    <xs:complexType>
                        <xs:sequence>
                            <xs:element name="issued" type="xs:dateTime"/>
                            <xs:element name="expiration" type="xs:dateTime" minOccurs="0"/>
                            <xs:element name="client" type="holder"/>
                            <xs:element name="instance" type="holder"/>
                            <xs:element name="product">
                                <xs:complexType>
                                    <xs:sequence>
                                        <xs:element name="database" type="xs:string" minOccurs="0" maxOccurs="unbounded"/>
                                        <xs:element name="host" type="xs:string" minOccurs="0" maxOccurs="unbounded"/>
                                        <xs:element name="property" minOccurs="0" maxOccurs="unbounded">
                                            <xs:complexType>
                                                <xs:attribute name="name" type="xs:string" use="required"/>
                                                <xs:attribute name="value" type="xs:string" use="required"/>
                                            </xs:complexType>
                                        </xs:element>
                                    </xs:sequence>
                                    <xs:attribute name="id" type="guid" use="required"/>
                                    <xs:attribute name="name" type="xs:string" use="required"/>
                                </xs:complexType>
                            </xs:element>
                            <xs:any namespace="http://www.w3.org/2000/09/xmldsig#" processContents="skip" minOccurs="0"/>
                        </xs:sequence>
                    </xs:complexType>
                </xs:element>
            </xs:schema>)

        ''' <summary>
        ''' The class has only shared members, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws an <see cref="XmlSchemaValidationException"/> when the document is not a licence.
        ''' </summary>
        Public Shared Sub Validate(doc As XDocument)
            ' With a Nothing handler, XDocument.Validate throws on the first error. The schema has
            ' no target namespace, so the licence elements must be in no namespace. The sequence
            ' fixes their order: a host listed before a database fails, and so does a missing
            ' instance element. The guid pattern is anchored, so only the bare 8-4-4-4-12 hex form
            ' passes, with no braces. The xmldsig element is optional here, so an unsigned
            ' document passes this check and is refused only by License.Verify.
            doc.Validate(Schemas, Nothing)
        End Sub

        ''' <summary>
        ''' The XElement literal is read through its own reader, so the schema is built from the
        ''' in-memory tree.
        ''' </summary>
        Private Shared Function CreateSchemas(xsd As XElement) As XmlSchemaSet
            Dim schemas As New XmlSchemaSet()
            Using reader As XmlReader = xsd.CreateReader()
                ' A Nothing target namespace tells the set to use the schema's own, which is none.
                schemas.Add(Nothing, reader)
            End Using
            ' Compiling happens once, when the Schemas field is first initialised. A schema error
            ' would therefore fail the type's initialisation and not a single validation.
            schemas.Compile()
            Return schemas
        End Function

    End Class

End Namespace
