' Computes the physical and virtual locations of the shared plugins folder, of one plugin's
' folder, and of plugins.js, by joining the client root, "plugins" and the plugin id. Shared
' members describe the folder shared by all plugins, and instance members describe the one plugin
' given to the constructor. It also creates missing folders and files on demand, and loads the
' plugin list from the plugin service once per process so that later calls reuse it.
Imports System.IO
Imports Sydatra.Client.Environment
Imports Sydatra.Services.Plugins

Public NotInheritable Class PluginEnvironment

#Region " Constructor "
    Public Sub New(pluginId As String)
        _pluginId = pluginId
    End Sub
#End Region

#Region " Constants "

    Private Const VIRTUAL_PATH_DELIMITER As String = "/"
    Private Const PHYSICAL_PATH_DELIMITER As String = "\"

#End Region

#Region " Properties "
    Private _pluginId As String = Nothing
    Public ReadOnly Property PluginID As String
        Get
            Return Me._pluginId
        End Get
    End Property

    Public Shared ReadOnly Property PluginsDirectoryName As String
        Get
            Return "plugins"
        End Get
    End Property

    Public ReadOnly Property PluginDirectoryName As String
        Get
            Return Me._pluginId
        End Get
    End Property

    ''' <summary>
    ''' With root R and plugin id "abc", the physical paths are R\plugins, R\plugins\abc and
    ''' R\plugins\plugins.js.
    ''' </summary>
    Public Shared ReadOnly Property PhysicalRootPath As String
        Get
            Return ClientEnvironment.RootDirectory
        End Get
    End Property
    ''' <summary>
    ''' GetPath adds no trimming, so a root that already ends in "\" produces a doubled separator.
    ''' </summary>
    Public Shared ReadOnly Property PhysicalPluginsDirectoryPath As String
        Get
            Return GetPath(PHYSICAL_PATH_DELIMITER, {PhysicalRootPath, PluginsDirectoryName})
        End Get
    End Property
    Public ReadOnly Property PhysicalPluginDirectoryPath As String
        Get
            Return GetPath(PHYSICAL_PATH_DELIMITER, {PhysicalRootPath, PluginsDirectoryName, PluginDirectoryName})
        End Get
    End Property
    Public Shared ReadOnly Property PhysicalPluginsFilePath As String
        Get
            Return GetPath(PHYSICAL_PATH_DELIMITER, {PhysicalRootPath, PluginsDirectoryName, "plugins.js"})
        End Get
    End Property

    Public Shared ReadOnly Property VirtualRootPath As String
        Get
            ' Joined with "/": "~/plugins", not "~//plugins" (which Mono maps outside the application).
            Return "~"
        End Get
    End Property
    ''' <summary>
    ''' Joining "~" gives "~/plugins", "~/plugins/abc" and "~/plugins/plugins.js" for plugin "abc".
    ''' </summary>
    Public Shared ReadOnly Property VirtualPluginsDirectoryPath As String
        Get
            Return GetPath(VIRTUAL_PATH_DELIMITER, {VirtualRootPath, PluginsDirectoryName})
        End Get
    End Property
    Public ReadOnly Property VirtualPluginDirectoryPath As String
        Get
            Return GetPath(VIRTUAL_PATH_DELIMITER, {VirtualRootPath, PluginsDirectoryName, PluginDirectoryName})
        End Get
    End Property
    Public Shared ReadOnly Property VirtualPluginsFilePath As String
        Get
            Return GetPath(VIRTUAL_PATH_DELIMITER, {VirtualRootPath, PluginsDirectoryName, "plugins.js"})
        End Get
    End Property

    Public Shared ReadOnly Property PluginsFileExists As Boolean
        Get
            Return File.Exists(path:=PhysicalPluginsFilePath)
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub CreatePluginDirectory()
        EnsureDirectoryExists(path:=Me.PhysicalPluginDirectoryPath)
    End Sub
    Public Sub CreateScriptsDirectory()
        EnsureDirectoryExists(path:=Me.PhysicalPluginDirectoryPath)
    End Sub

    ''' <summary>
    ''' The caller owns the returned stream and must dispose it. File.Create inside EnsureFileExists
    ''' throws if the plugins directory does not exist yet.
    ''' </summary>
    Public Shared Function OpenPluginsFile() As FileStream
        EnsureFileExists(path:=PhysicalPluginsFilePath)
        ' When only a mode is given, File.Open opens for read and write with no sharing, so a
        ' second open fails while this stream is open.
        Return File.Open(path:=PhysicalPluginsFilePath, mode:=FileMode.OpenOrCreate)
    End Function

    ''' <summary>
    ''' Cached plugin list shared by all instances. It stays Nothing until the first successful
    ''' service call, so a failed call is retried on the next IteratePlugins.
    ''' </summary>
    Private Shared _plugins As PluginCollection = Nothing
    Public Shared Sub IteratePlugins(func As Action(Of PluginDTO))
        If _plugins Is Nothing Then _plugins = CType(New PluginServiceClient(), IPluginService).GetPlugins().Data
        For Each plugin As PluginDTO In _plugins
            func.Invoke(plugin)
        Next
    End Sub

#Region " Minor Functions "

    ''' <summary>
    ''' Joins the parts exactly as given, with no normalization. The ParamArray lets callers pass an
    ''' array literal.
    ''' </summary>
    Private Shared Function GetPath(delimiter As String, ParamArray parts() As String) As String
        Return String.Join(delimiter, parts)
    End Function
    Private Shared Sub EnsureDirectoryExists(path As String)
        If Not Directory.Exists(path:=path) Then Directory.CreateDirectory(path:=path)
    End Sub

    ''' <summary>
    ''' The Using block closes the stream returned by File.Create at once, so the file is not left
    ''' locked for the File.Open that follows.
    ''' </summary>
    Private Shared Sub EnsureFileExists(path As String)
        If Not File.Exists(path:=path) Then
            Using File.Create(path:=path)
            End Using
        End If
    End Sub

#End Region

#End Region

End Class
