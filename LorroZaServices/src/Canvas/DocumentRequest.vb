' Request message that identifies a document by Guid, with an optional entity, a row number, a
' file flag, an event name and a collection of rule context values. Only Context is prepared by
' the constructor; the rest keep their type defaults until set.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DocumentRequest

        Private _DocumentID As Guid
        ''' <summary>
        ''' Nullable, so "no entity" is Nothing, while RowID below is a plain Integer that reads 0
        ''' when not supplied.
        ''' </summary>
        Private _EntityID As Integer?
        Private _RowID As Integer
        Private _IsFile As Boolean
        Private _EventName As String
        Private _Context As Rules.ContextValueCollection

        Public Sub New()
            ' Gives callers an empty collection to add to; a deserialized request skips this and
            ' has Context Nothing if the message left it out.
            Context = New Rules.ContextValueCollection()
        End Sub

        <DataMember>
        Public Property DocumentID As Guid
            Get
                Return _DocumentID
            End Get
            Set(value As Guid)
                _DocumentID = value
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
        Public Property RowID As Integer
            Get
                Return _RowID
            End Get
            Set(value As Integer)
                _RowID = value
            End Set
        End Property

        <DataMember>
        Public Property IsFile As Boolean
            Get
                Return _IsFile
            End Get
            Set(value As Boolean)
                _IsFile = value
            End Set
        End Property

        <DataMember>
        Public Property EventName As String
            Get
                Return _EventName
            End Get
            Set(value As String)
                _EventName = value
            End Set
        End Property

        <DataMember>
        Public Property Context As Rules.ContextValueCollection
            Get
                Return _Context
            End Get
            Set(value As Rules.ContextValueCollection)
                _Context = value
            End Set
        End Property

    End Class

End Namespace
