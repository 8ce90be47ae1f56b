' Defines the serializable result envelope that service operations return: an optional
' ServiceError plus, in the generic subclass, a typed Data value. Each ServiceResponse(Of T) type
' adds itself to a shared known-type set from its shared constructor. The KnownType attribute
' hands that set to the DataContract serializer, so derived responses can travel where the base
' type is declared. Create builds the matching envelope for a type at runtime, which ServiceClient
' uses to turn an exception into an error response.
Imports System.Runtime.Serialization

<DataContract(Namespace:=ServicesNamespace)>
<KnownType("GetKnownTypes")>
Public Class ServiceResponse

    Private Shared ReadOnly KnownTypes As New HashSet(Of Type)

    Public Shared ReadOnly OK As ServiceResponse = New EmptyResponse

    Public Shared Function Create(dataType As Type, Optional err As ServiceError = Nothing) As ServiceResponse

        Dim args = dataType.GetGenericArguments
        Dim resp As ServiceResponse

        ' A non-generic type gets the base class. For a generic type only the first type argument
        ' is used, so ServiceResponse(Of Integer) yields a new ServiceResponse(Of Integer).
        If args.Length = 0 Then
            resp = New ServiceResponse()
        Else
            resp = DirectCast(Activator.CreateInstance(GetType(ServiceResponse(Of )).MakeGenericType(args(0))), ServiceResponse)
        End If

        resp.Error = err

        Return resp

    End Function

    Protected Shared Sub Register(Of T As ServiceResponse)()
        ' Shared constructors of different generic types may run concurrently, so the set is
        ' locked.
        SyncLock KnownTypes
            KnownTypes.Add(GetType(T))
        End SyncLock
    End Sub

    Private Shared Function GetKnownTypes() As Type()
        SyncLock KnownTypes
            Return KnownTypes.ToArray
        End SyncLock
    End Function

    <DataContract(Namespace:=ServicesNamespace)>
    Private NotInheritable Class EmptyResponse : Inherits ServiceResponse

        Shared Sub New()
            Register(Of EmptyResponse)()
        End Sub

        <DataMember(EmitDefaultValue:=False)>
        Public Overrides Property [Error] As ServiceError
            Get
                Return Nothing
            End Get
            Set(ByVal value As ServiceError)
                ' The shared OK instance is always errorless; assigning an error to it, including
                ' through SetError, throws NotSupportedException.
                Throw New NotSupportedException()
            End Set
        End Property

    End Class

    Public Sub New()
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    Public Overridable Property [Error] As ServiceError

    Public ReadOnly Property HasData As Boolean
        Get
            ' HasData is False for the base class and whenever Data holds Nothing.
            Return GetData() IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean
        Get
            Return [Error] IsNot Nothing
        End Get
    End Property

    Public Overridable Function GetData() As Object
        Return Nothing
    End Function

    Public Overridable Function GetDataType() As Type
        Return Nothing
    End Function

    Public Overridable Sub SetData(data As Object)
    End Sub

    Public Sub SetError(code As Integer, fmt As String, ParamArray args As Object())
        [Error] = New ServiceError(code, fmt, args)
    End Sub

End Class

<DataContract(Namespace:=ServicesNamespace)>
Public Class ServiceResponse(Of T)
    Inherits ServiceResponse

    Shared Sub New()
        Register(Of ServiceResponse(Of T))()
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(data As T)
        Me.Data = data
    End Sub

    Public Shared Widening Operator CType(data As T) As ServiceResponse(Of T)
        Return New ServiceResponse(Of T)(data)
    End Operator

    <DataMember()>
    Public Property Data As T

    Public NotOverridable Overrides Function GetData() As Object
        Return Me.Data
    End Function

    Public NotOverridable Overrides Function GetDataType() As Type
        Return GetType(T)
    End Function

    Public NotOverridable Overrides Sub SetData(data As Object)
        Me.Data = CType(data, T)
    End Sub

End Class
