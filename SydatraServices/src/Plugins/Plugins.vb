Imports System.Runtime.Serialization

Namespace Plugins

	''' <summary>
	''' A DTO contract for a plugin
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class PluginDTO

		''' <summary>
		''' Gets or sets the unique identifier of the plugin
		''' </summary>
		<DataMember()> _
		Public Property CustomID As String

		''' <summary>
		''' Gets or sets the name of the plugin
		''' </summary>
		<DataMember()> _
		Public Property Name As String

		''' <summary>
		''' Gets or sets the description of the plugin
		''' </summary>
		<DataMember()> _
		Public Property Description As String

		''' <summary>
		''' Gets or sets the icon name of the plugin
		''' </summary>
		<DataMember()> _
		Public Property Icon As String

		''' <summary>
		''' Gets or sets a value indicating whether the plugin is enabled/disabled
		''' </summary>
		<DataMember()> _
		Public Property IsEnabled As Boolean

		''' <summary>
		''' Gets or sets the plugin version
		''' </summary>
		<DataMember()> _
		Public Property Version As String

	End Class

	''' <summary>
	''' The implicit parameterless constructor is the one the serializer uses to create this
	''' collection.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Plugin")> _
	Public NotInheritable Class PluginCollection : Inherits List(Of PluginDTO)
	End Class

	''' <summary>
	''' Each member passes a lambda to the base Invoke, which supplies the service instance, and
	''' names the response type explicitly.
	''' </summary>
	Public NotInheritable Class PluginServiceClient
		Inherits ServiceClient(Of IPluginService) : Implements IPluginService

		Public Function GetPlugins() As ServiceResponse(Of PluginCollection) Implements IPluginService.GetPlugins
			Return Invoke(Of ServiceResponse(Of PluginCollection))(Function(service) service.GetPlugins())
		End Function

		Public Function GetPluginsHash() As ServiceResponse(Of String) Implements IPluginService.GetPluginsHash
			' Returns only a string inside the response, not the plugin list.
			Return Invoke(Of ServiceResponse(Of String))(Function(service) service.GetPluginsHash())
		End Function

	End Class

End Namespace
