' Wire contract for one dynamic property entry: a variable Guid and two path strings, one labelled
' client and one labelled server. It only carries these values; nothing here resolves or validates
' the paths, and ComponentDTO holds a list of these entries in its Dynamics member.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DynamicPropertyDTO

        Private _VariableID As Guid
        Private _ClientPath As String
        Private _ServerPath As String

        <DataMember>
        Public Property VariableID As Guid
            Get
                Return _VariableID
            End Get
            Set(value As Guid)
                _VariableID = value
            End Set
        End Property

        <DataMember>
        Public Property ClientPath As String
            Get
                Return _ClientPath
            End Get
            Set(value As String)
                _ClientPath = value
            End Set
        End Property

        <DataMember>
        Public Property ServerPath As String
            Get
                Return _ServerPath
            End Get
            Set(value As String)
                _ServerPath = value
            End Set
        End Property

    End Class

End Namespace
