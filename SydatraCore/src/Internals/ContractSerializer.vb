Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml

Namespace Internals

    ''' <summary>
    ''' Turns data contract objects into XML, binary XML or JSON and back, as the program stores
    ''' them in settings, views and documents.
    ''' </summary>
    Public NotInheritable Class ContractSerializer

        ''' <summary>
        ''' The class has only shared members, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The contract type: the declared one, unless that is only Object.
        ''' </summary>
        Private Shared Function ContractType(Of T)(obj As T) As Type
            ' Only when T is Object is the runtime type used, so ToXML(Of Object)(New Foo())
            ' writes Foo's contract. A derived object passed as its declared base type is written
            ' against the base contract, so the serializer must know the derived type.
            If GetType(T) Is GetType(Object) AndAlso obj IsNot Nothing Then Return obj.GetType()
            Return GetType(T)
        End Function

        Public Shared Function ToXML(Of T)(obj As T, Optional indent As Boolean = False) As String
            Dim serializer As New DataContractSerializer(ContractType(obj))
            Dim sb As New StringBuilder()
            ' The result starts at the root element, with no XML declaration.
            Dim settings As New XmlWriterSettings With {.Indent = indent, .OmitXmlDeclaration = True}
            ' The writer is disposed before sb.ToString() so that its buffered output reaches the
            ' builder.
            Using writer As XmlWriter = XmlWriter.Create(sb, settings)
                serializer.WriteObject(writer, obj)
            End Using
            Return sb.ToString()
        End Function

        Public Shared Function FromXML(Of T)(xml As String) As T
            ' Blank or whitespace text returns Nothing, which is the default of T (0 for Integer).
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            ' Reading uses the declared T, not a runtime type, so the root element must match T's
            ' contract.
            Dim serializer As New DataContractSerializer(GetType(T))
            Using reader As XmlReader = XmlReader.Create(New StringReader(xml))
                Return DirectCast(serializer.ReadObject(reader), T)
            End Using
        End Function

        Public Shared Function ToObject(Of T)(xml As String) As T
            Return FromXML(Of T)(xml)
        End Function

        Public Shared Function ToBinary(Of T)(obj As T) As Byte()
            Dim serializer As New DataContractSerializer(ContractType(obj))
            Using ms As New MemoryStream()
                ' The binary writer is closed before ms.ToArray() so that all its output is in the
                ' stream.
                Using writer As XmlDictionaryWriter = XmlDictionaryWriter.CreateBinaryWriter(ms)
                    serializer.WriteObject(writer, obj)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function FromBinary(Of T)(data As Byte()) As T
            ' A null or empty array returns the default of T.
            If data Is Nothing OrElse data.Length = 0 Then Return Nothing
            Dim serializer As New DataContractSerializer(GetType(T))
            ' Max quotas lift the reader's limits on depth, string length and array size.
            Using reader As XmlDictionaryReader = XmlDictionaryReader.CreateBinaryReader(data, XmlDictionaryReaderQuotas.Max)
                Return DirectCast(serializer.ReadObject(reader), T)
            End Using
        End Function

        Public Shared Function ToJSON(Of T)(obj As T, Optional indent As Boolean = False) As String
            Dim serializer As New DataContractJsonSerializer(ContractType(obj))
            Using ms As New MemoryStream()
                ' The False argument means the writer does not own ms, so the outer Using disposes
                ' the stream.
                Using writer As XmlDictionaryWriter = JsonReaderWriterFactory.CreateJsonWriter(ms, Encoding.UTF8, False, indent)
                    serializer.WriteObject(writer, obj)
                End Using
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' A deep copy made through the object's contract.
        ''' </summary>
        Public Shared Function Clone(Of T)(obj As T) As T
            If obj Is Nothing Then Return Nothing
            ' Clone always uses the runtime type, so a derived object keeps its own type. The cast
            ' to T then holds, because the copy has obj's type.
            Dim serializer As New DataContractSerializer(obj.GetType())
            Using ms As New MemoryStream()
                serializer.WriteObject(ms, obj)
                ' The stream is rewound after writing; without this, ReadObject would start at the
                ' end and fail.
                ms.Position = 0
                Return DirectCast(serializer.ReadObject(ms), T)
            End Using
        End Function

    End Class

End Namespace
