' Wire contract, named Designer on the wire, that pairs a DocumentDTO with optional ID and name
' pairs for a document type, an entity type, an extension and a folder. Two further members,
' IsFileBased and IsListBased, are computed from which IDs are present rather than stored. Names
' are plain strings and nothing here keeps each name in step with its ID.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract(Name:="Designer", [Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DesignerDTO

        Private _Document As DocumentDTO
        ''' <summary>
        ''' Integer? so an unset ID is Nothing, which is exactly what the two computed flags test.
        ''' </summary>
        Private _DocumentTypeID As Integer?
        Private _DocumentTypeName As String
        Private _EntityTypeID As Integer?
        Private _EntityTypeName As String
        Private _ExtensionID As Integer?
        Private _ExtensionName As String
        Private _FolderID As Integer?
        Private _FolderName As String

        <DataMember>
        Public Property Document As DocumentDTO
            Get
                Return _Document
            End Get
            Set(value As DocumentDTO)
                _Document = value
            End Set
        End Property

        <DataMember>
        Public Property DocumentTypeID As Integer?
            Get
                Return _DocumentTypeID
            End Get
            Set(value As Integer?)
                _DocumentTypeID = value
            End Set
        End Property

        <DataMember>
        Public Property DocumentTypeName As String
            Get
                Return _DocumentTypeName
            End Get
            Set(value As String)
                _DocumentTypeName = value
            End Set
        End Property

        <DataMember>
        Public Property EntityTypeID As Integer?
            Get
                Return _EntityTypeID
            End Get
            Set(value As Integer?)
                _EntityTypeID = value
            End Set
        End Property

        <DataMember>
        Public Property EntityTypeName As String
            Get
                Return _EntityTypeName
            End Get
            Set(value As String)
                _EntityTypeName = value
            End Set
        End Property

        <DataMember>
        Public Property ExtensionID As Integer?
            Get
                Return _ExtensionID
            End Get
            Set(value As Integer?)
                _ExtensionID = value
            End Set
        End Property

        <DataMember>
        Public Property ExtensionName As String
            Get
                Return _ExtensionName
            End Get
            Set(value As String)
                _ExtensionName = value
            End Set
        End Property

        <DataMember>
        Public Property FolderID As Integer?
            Get
                Return _FolderID
            End Get
            Set(value As Integer?)
                _FolderID = value
            End Set
        End Property

        <DataMember>
        Public Property FolderName As String
            Get
                Return _FolderName
            End Get
            Set(value As String)
                _FolderName = value
            End Set
        End Property

        ''' <summary>
        ''' Derived from DocumentTypeID: with DocumentTypeID = 4 this reads True, with Nothing it
        ''' reads False. The empty setter exists because a DataMember needs one for deserialization;
        ''' any incoming value is discarded.
        ''' </summary>
        <DataMember>
        Public Property IsFileBased As Boolean
            Get
                Return DocumentTypeID.HasValue
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Same pattern keyed on ExtensionID. Nothing makes the two flags exclusive: with both
        ''' DocumentTypeID and ExtensionID set both read True, and with neither set both read False.
        ''' </summary>
        <DataMember>
        Public Property IsListBased As Boolean
            Get
                Return ExtensionID.HasValue
            End Get
            Set(value As Boolean)

            End Set
        End Property

    End Class

End Namespace
