' Wire contract for one action: an ID string, a PluginID string and a list of ActionParameterDTO
' entries, each serialized as a Parameter element.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class ActionDTO

        Private _ID As String
        Private _PluginID As String
        Private _Parameters As ParameterCollection

        Public Sub New()
            MyBase.New()
            ' Gives Parameters an empty list so code building an action can add to it at once;
            ' DataContractSerializer skips constructors when deserializing, so a received action
            ' has Parameters Nothing if the message omitted it.
            Parameters = New ParameterCollection()
        End Sub

        <DataMember>
        Public Property ID As String
            Get
                Return _ID
            End Get
            Set(value As String)
                _ID = value
            End Set
        End Property

        <DataMember>
        Public Property PluginID As String
            Get
                Return _PluginID
            End Get
            Set(value As String)
                _PluginID = value
            End Set
        End Property

        <DataMember>
        Public Property Parameters As ParameterCollection
            Get
                Return _Parameters
            End Get
            Set(value As ParameterCollection)
                _Parameters = value
            End Set
        End Property

    End Class

End Namespace
