Imports Sydatra.Core.Plugins
Imports Sydatra.Services
Imports Sydatra.Services.Plugins

Namespace Plugins
	''' <summary>
	''' Provides operations to query plugins.
	''' This class cannot be inherited.
	''' </summary>
	Friend NotInheritable Class PluginService
		Inherits ServiceHost(Of IPluginService, PluginService)
		Implements IPluginService

		''' <summary>
		''' Returns a collection of available plugins.
		''' </summary>
		<ServiceOperation>
		Friend Function GetPlugins() As ServiceResponse(Of PluginCollection) Implements IPluginService.GetPlugins
			' Each registered plugin is copied into a DTO. Version.ToString is called on every
			' plugin, so each plugin needs a Version set.
			Dim resPlugins = New PluginCollection()
			For Each plugin As IPlugin In PluginRegistry.GetPlugins()
				Dim dto = New PluginDTO With {
					.CustomID = plugin.CustomID,
					.Name = plugin.Name,
					.Description = plugin.Description,
					.Icon = plugin.Icon,
					.IsEnabled = plugin.IsEnabled,
					.Version = plugin.Version.ToString()
				}
				resPlugins.Add(dto)
			Next

			Return New ServiceResponse(Of PluginCollection)(resPlugins)
		End Function

		''' <summary>
		''' Returns a hash of all available plugins.
		''' </summary>
		<ServiceOperation>
		Friend Function GetPluginsHash() As ServiceResponse(Of String) Implements IPluginService.GetPluginsHash
			' The registry's hash is returned as it is; nothing is computed here.
			Return New ServiceResponse(Of String)(PluginRegistry.Hash)
		End Function
	End Class
End Namespace
