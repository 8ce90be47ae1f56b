' Wire contract holding an ElementContextScope, an optional entity ID and a depth, with no
' validation of any of them.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class ElementContextDTO

        Private _Scope As ElementContextScope
        Private _EntityId As Integer?
        ''' <summary>
        ''' Plain Integer, reading 0 when not set; no range is enforced.
        ''' </summary>
        Private _Depth As Integer

        Public Sub New()
            ' Objects built in code start at DescendantsOnly; deserialization skips constructors,
            ' so a message without Scope yields the enum's zero value instead.
            Scope = ElementContextScope.DescendantsOnly
        End Sub

        <DataMember>
        Public Property Scope As ElementContextScope
            Get
                Return _Scope
            End Get
            Set(value As ElementContextScope)
                _Scope = value
            End Set
        End Property

        <DataMember>
        Public Property EntityId As Integer?
            Get
                Return _EntityId
            End Get
            Set(value As Integer?)
                _EntityId = value
            End Set
        End Property

        <DataMember>
        Public Property Depth As Integer
            Get
                Return _Depth
            End Get
            Set(value As Integer)
                _Depth = value
            End Set
        End Property

    End Class

End Namespace
