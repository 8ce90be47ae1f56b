''' <summary>
''' An empty class that declares only the type name.
''' </summary>
Public Class PluginModuleScript

End Class
