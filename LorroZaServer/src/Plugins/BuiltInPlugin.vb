Imports LorroZa.Core.Plugins

Namespace Plugins

    ''' <summary>
    ''' Represents the built-in plugin.
    ''' </summary>
    Friend NotInheritable Class BuiltInPlugin : Inherits PluginBase

        Friend Sub New()
            ' Identifier "builtin".
            MyBase.New("builtin", "Built-In", "Built-In platform actions.")
            ' Set in the constructor, so every instance starts enabled.
            IsEnabled = True
        End Sub

        ''' <summary>
        ''' Records the plugin (Plugin_Data) as registered at this start, so that the plugins' view lists it.
        ''' </summary>
        Protected Overrides Sub InitPlugin()
            Using New DataSession
                InitPluginData()
            End Using
        End Sub

    End Class

End Namespace
