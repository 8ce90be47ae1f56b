' Wire contract describing the script attached to a document: an optional script Guid, a script
' name, a case-insensitive variable bag and a view-state string. DocumentDTO's constructor creates
' one of these with every member still unset.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DocumentScriptDTO

        ''' <summary>
        ''' Nullable, so a document with no script can carry Nothing here.
        ''' </summary>
        Private _ScriptID As Guid?
        Private _ScriptName As String
        ''' <summary>
        ''' No constructor creates this, so Context is Nothing until assigned; lookups in it ignore
        ''' key case.
        ''' </summary>
        Private _Context As ContextVariablesDTO
        Private _ViewStateID As String

        <DataMember>
        Public Property ScriptID As Guid?
            Get
                Return _ScriptID
            End Get
            Set(value As Guid?)
                _ScriptID = value
            End Set
        End Property

        <DataMember>
        Public Property ScriptName As String
            Get
                Return _ScriptName
            End Get
            Set(value As String)
                _ScriptName = value
            End Set
        End Property

        <DataMember>
        Public Property Context As ContextVariablesDTO
            Get
                Return _Context
            End Get
            Set(value As ContextVariablesDTO)
                _Context = value
            End Set
        End Property

        <DataMember>
        Public Property ViewStateID As String
            Get
                Return _ViewStateID
            End Get
            Set(value As String)
                _ViewStateID = value
            End Set
        End Property

    End Class

End Namespace
