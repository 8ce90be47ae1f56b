' Abstract root of the canvas component contracts: every component carries a Guid ID, an
' AttributesDTO exposed through IHasAttributes, and a list of DynamicPropertyDTO entries. Derived
' contracts such as ElementDTO and DocumentDTO add their own members after these three in the
' serialized order.
Imports Sydatra.Services
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public MustInherit Class ComponentDTO

        Implements IHasAttributes

        Private _ID As Guid
        Private _Attributes As AttributesDTO
        Private _Dynamics As DynamicPropertyCollection

        ''' <summary>
        ''' Both collections start non-null for objects built in code; deserialized objects skip
        ''' this constructor and may leave them Nothing.
        ''' </summary>
        Protected Sub New()
            Attributes = New AttributesDTO()
            Dynamics = New DynamicPropertyCollection()
        End Sub

        ''' <summary>
        ''' Order fixes the element sequence ID, Attributes, Dynamics; changing these numbers
        ''' changes the XML shape clients expect.
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property ID As Guid
            Get
                Return _ID
            End Get
            Set(ByVal value As Guid)
                _ID = value
            End Set
        End Property

        <DataMember(Order:=2)>
        Public Property Attributes As AttributesDTO Implements IHasAttributes.Attributes
            Get
                Return _Attributes
            End Get
            Set(ByVal value As AttributesDTO)
                _Attributes = value
            End Set
        End Property

        <DataMember(Order:=3)>
        Public Property Dynamics As DynamicPropertyCollection
            Get
                Return _Dynamics
            End Get
            Set(ByVal value As DynamicPropertyCollection)
                _Dynamics = value
            End Set
        End Property

    End Class

End Namespace
