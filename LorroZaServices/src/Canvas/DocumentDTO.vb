' Wire contract, named Document, for a whole canvas document: the ComponentDTO ID, attributes and
' dynamics, plus a CanvasType, optional entity and session IDs, the element list, a script
' description, a variable collection and two hash strings. Elements is a list of the abstract
' ElementDTO, so which concrete elements it can carry depends on the types ElementDTO has
' registered.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract(Name:="Document", [Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DocumentDTO

        Inherits ComponentDTO

        Private _Type As CanvasType
        Private _EntityID As Integer?
        Private _SessionID As Guid?
        Private _Elements As List(Of ElementDTO)
        Private _Script As DocumentScriptDTO
        Private _Variables As CanvasVariableCollection
        ''' <summary>
        ''' Hash and DynamicHash are carried as opaque strings; nothing in this class computes or
        ''' checks them.
        ''' </summary>
        Private _Hash As String
        Private _DynamicHash As String

        ''' <summary>
        ''' MyBase.New already created Attributes and Dynamics; this adds an empty element list and
        ''' a blank script but leaves Variables Nothing. Deserialized documents skip this, so any of
        ''' these may be Nothing if absent from the message.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Elements = New List(Of ElementDTO)()
            Script = New DocumentScriptDTO()
        End Sub

        <DataMember>
        Public Property Type As CanvasType
            Get
                Return _Type
            End Get
            Set(value As CanvasType)
                _Type = value
            End Set
        End Property

        <DataMember>
        Public Property EntityID As Integer?
            Get
                Return _EntityID
            End Get
            Set(value As Integer?)
                _EntityID = value
            End Set
        End Property

        <DataMember>
        Public Property SessionID As Guid?
            Get
                Return _SessionID
            End Get
            Set(value As Guid?)
                _SessionID = value
            End Set
        End Property

        <DataMember>
        Public Property Elements As List(Of ElementDTO)
            Get
                Return _Elements
            End Get
            Set(value As List(Of ElementDTO))
                _Elements = value
            End Set
        End Property

        <DataMember>
        Public Property Script As DocumentScriptDTO
            Get
                Return _Script
            End Get
            Set(value As DocumentScriptDTO)
                _Script = value
            End Set
        End Property

        <DataMember>
        Public Property Variables As CanvasVariableCollection
            Get
                Return _Variables
            End Get
            Set(value As CanvasVariableCollection)
                _Variables = value
            End Set
        End Property

        <DataMember>
        Public Property Hash As String
            Get
                Return _Hash
            End Get
            Set(value As String)
                _Hash = value
            End Set
        End Property

        <DataMember>
        Public Property DynamicHash As String
            Get
                Return _DynamicHash
            End Get
            Set(value As String)
                _DynamicHash = value
            End Set
        End Property

    End Class

End Namespace
