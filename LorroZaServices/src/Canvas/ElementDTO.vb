' Abstract base for canvas elements adding an error list and a shared registry of concrete element
' types. The KnownType attribute makes the serializer call GetKnownTypes, which returns whatever
' AddKnownType has collected, so only added subclasses are announced this way.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <KnownType("GetKnownTypes"), DataContract(Name:="Element", [Namespace]:="http://schemas.example/v5.3.0/services")>
    Public MustInherit Class ElementDTO

        Inherits ComponentDTO

        Private _Errors As List(Of ElementErrorDTO)
        Private Shared ReadOnly KnownTypes As New HashSet(Of Type)()

        Protected Sub New()
            MyBase.New()
        End Sub

        <DataMember>
        Public Property Errors As List(Of ElementErrorDTO)
            Get
                Return _Errors
            End Get
            Set(value As List(Of ElementErrorDTO))
                _Errors = value
            End Set
        End Property

        ''' <summary>
        ''' Not a DataMember, so it is never serialized; False both for a Nothing list and for an
        ''' empty one.
        ''' </summary>
        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors IsNot Nothing AndAlso Errors.Count > 0
            End Get
        End Property

        Public Overridable ReadOnly Property IsCreatable As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property IsDestroyable As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared Sub AddKnownType(ByVal type As Type)
            ' A HashSet, so registering the same type twice adds nothing.
            KnownTypes.Add(type)
        End Sub

        ' ReSharper disable once UnusedMember.Local
        Private Shared Function GetKnownTypes() As IEnumerable(Of Type)
            Return KnownTypes
        End Function

    End Class

End Namespace
