Namespace Plugins
    ''' <summary>
    ''' Interface methods for launching, handling configuration/options, and managing plugin lifetime.
    ''' <para>Use the [assembly: SecurityCritical] attribute as necessary for implementing class.</para>
    ''' </summary>
    ''' <remarks>Nov 2019 - unified version of all interface properties shared among legacy plugins and new framework.</remarks>
    Public Interface IPlugin
        ''' <summary>
        ''' Unique ID for the plugin. Used for license checks.
        ''' </summary>
        ReadOnly Property CustomID As String
        ''' <summary>
        ''' Plugin friendly name. Shared between legacy and new framework
        ''' </summary>
        ReadOnly Property Name As String
        ''' <summary>
        ''' Plugin classes, purpose and other details.
        ''' </summary>
        ReadOnly Property Description As String
        ''' <summary>
        ''' Binded icon
        ''' </summary>
        ReadOnly Property Icon As String
        ''' <summary>
        ''' Boolean value to plugin supervisor that this plugin is configured and ready to run.
        ''' </summary>
        ReadOnly Property IsEnabled As Boolean

        ''' <summary>
        ''' Gets latest plugin revision
        ''' </summary>
        ReadOnly Property Version As Version
        ''' <summary>
        ''' Declared platform version bounds for this plugin. Nothing here requires MinPlatform to
        ''' be at or below MaxPlatform, so any range check belongs to the code that reads these
        ''' values.
        ''' </summary>
        ReadOnly Property MinPlatform As Version
        ReadOnly Property MaxPlatform As Version
        ''' <summary>
        ''' Run an initialization on the Plugin
        ''' </summary>
        Sub InitPlugin()
    End Interface

End Namespace
