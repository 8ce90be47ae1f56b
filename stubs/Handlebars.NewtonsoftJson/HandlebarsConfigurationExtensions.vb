' Stand-in for the Handlebars.Net extension that reads Newtonsoft.Json values, which no registry here
' serves. UseNewtonsoftJson teaches Handlebars.Net to read JObject members, to iterate JObject and
' JArray, and to use each JValue as the plain value it holds.
Imports System.Runtime.CompilerServices
Imports HandlebarsDotNet.Iterators
Imports HandlebarsDotNet.MemberAccessors
Imports HandlebarsDotNet.ObjectDescriptors
Imports HandlebarsDotNet.PathStructure
Imports Newtonsoft.Json.Linq

Namespace HandlebarsDotNet.Extension.NewtonsoftJson

    Public Module HandlebarsConfigurationExtensions

        ''' <summary>
        ''' Lets templates read JObject and JArray values handed in as data.
        ''' </summary>
        <Extension()>
        Public Function UseNewtonsoftJson(configuration As HandlebarsConfiguration) As HandlebarsConfiguration
            configuration.ObjectDescriptorProviders.Add(New JTokenDescriptorProvider())
            Return configuration
        End Function

        ''' <summary>
        ''' A JValue stands for the value it holds; objects and arrays stay tokens.
        ''' </summary>
        Friend Function Unwrap(token As JToken) As Object
            If token Is Nothing Then Return Nothing
            Dim value = TryCast(token, JValue)
            Return If(value Is Nothing, token, value.Value)
        End Function

    End Module

    Friend NotInheritable Class JTokenDescriptorProvider
        Implements IObjectDescriptorProvider

        Public Function TryGetDescriptor(type As Type, ByRef value As ObjectDescriptor) As Boolean Implements IObjectDescriptorProvider.TryGetDescriptor
            If GetType(JObject).IsAssignableFrom(type) Then
                value = New ObjectDescriptor(type, New JObjectAccessor(),
                                             Function(d, o) DirectCast(o, JObject).Properties().Select(Function(p) ChainSegment.Create(p.Name)).ToArray(),
                                             Function(d) New ObjectIterator(d))
                Return True
            End If
            If GetType(JArray).IsAssignableFrom(type) Then
                value = New ObjectDescriptor(type, New JArrayAccessor(),
                                             Function(d, o) Enumerable.Range(0, DirectCast(o, JArray).Count).Select(Function(i) ChainSegment.Create(i)).ToArray(),
                                             Function(d) New ObjectIterator(d))
                Return True
            End If
            Return False
        End Function

    End Class

    Friend NotInheritable Class JObjectAccessor
        Implements IMemberAccessor

        Public Function TryGetValue(instance As Object, memberName As ChainSegment, ByRef value As Object) As Boolean Implements IMemberAccessor.TryGetValue
            Dim token As JToken = Nothing
            If Not DirectCast(instance, JObject).TryGetValue(memberName.TrimmedValue, token) Then Return False
            value = Unwrap(token)
            Return True
        End Function

    End Class

    Friend NotInheritable Class JArrayAccessor
        Implements IMemberAccessor

        ''' <summary>
        ''' Reads an item by its index (as the iterator does), and the item count as length or
        ''' count.
        ''' </summary>
        Public Function TryGetValue(instance As Object, memberName As ChainSegment, ByRef value As Object) As Boolean Implements IMemberAccessor.TryGetValue
            Dim arr = DirectCast(instance, JArray)
            Dim name = memberName.TrimmedValue.Trim("["c, "]"c)
            Dim index As Integer
            If Integer.TryParse(name, index) Then
                If index < 0 OrElse index >= arr.Count Then Return False
                value = Unwrap(arr(index))
                Return True
            End If
            If String.Equals(name, "length", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, "count", StringComparison.OrdinalIgnoreCase) Then
                value = arr.Count
                Return True
            End If
            Return False
        End Function

    End Class

End Namespace
