' Declares a WCF service contract with two operations, returning a PluginCollection and a string
' inside ServiceResponse, plus numeric error codes for those responses.
Imports System.ServiceModel
Imports Sydatra.Services.Plugins

Namespace Plugins

    <ServiceContract(Namespace:=ServicesNamespace)>
    Public Interface IPluginService

        <OperationContract>
        Function GetPlugins() As ServiceResponse(Of PluginCollection)

        <OperationContract>
        Function GetPluginsHash() As ServiceResponse(Of String)

        ''' <summary> Error codes for service invocation </summary>
        Enum [Error] As Integer
            ''' <summary>
            ''' Codes start at 1 here, unlike the task contract.
            ''' </summary>
            PluginNotFound = 1
            PluginNotEnabled = 2
        End Enum

    End Interface

End Namespace
