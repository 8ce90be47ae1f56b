Imports System.Collections.Generic
Imports System.Linq
Imports Sydatra.Core.Security

Namespace Plugins

    ''' <summary>
    ''' Implements a registry of <see cref="IPlugin"/> instances.
    ''' Note: Plugins must only be registered once per application
    ''' domain.
    ''' </summary>
    Public NotInheritable Class PluginRegistry

#Region " private members "

        ''' <summary>
        ''' A plugin is indexed twice, by CustomID and by type full name. Both keys ignore case.
        ''' </summary>
        Private Shared ReadOnly PluginIDs As New Dictionary(Of String, IPlugin)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly PluginTypes As New Dictionary(Of String, IPlugin)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Stays Nothing until UpdateHash is called. Register does not refresh it.
        ''' </summary>
        Private Shared Property _hash As String

#End Region

#Region " public properties "

        ''' <summary>
        ''' Collects the custom IDs and version information
        ''' of every registered plugin into a cryptographic
        ''' hash.
        ''' </summary>
        Public Shared Property Hash As String
            Get
                Return _hash
            End Get
            Private Set(ByVal value As String)
                _hash = value
            End Set
        End Property

#End Region

#Region " public methods "

        ''' <summary>
        ''' Gets the plugin that matches the specified <b>type</b>
        ''' as registered, or return null.
        ''' </summary>
        ''' <typeparam name="T">The type of plugin to get.</typeparam>
        Public Shared Function [GetPlugin](Of T As IPlugin)() As T
            Dim plugin As IPlugin = Nothing
            ' Looks up the exact runtime type name only, so asking for a base type or interface
            ' returns Nothing.
            If PluginTypes.TryGetValue(GetType(T).FullName, plugin) = False Then
                Return Nothing
            Else
                Return DirectCast(plugin, T)
            End If
        End Function

        ''' <summary>
        ''' Gets the plugin that matches the specified <b>customID</b>
        ''' as registered, or return null.
        ''' </summary>
        ''' <param name="customID">The custom identifier of the
        ''' plugin to get.</param>
        Public Shared Function [GetPlugin](ByVal customID As String) As IPlugin
            Dim plugin As IPlugin = Nothing
            If PluginIDs.TryGetValue(customID, plugin) = False Then
                Return Nothing
            Else
                Return plugin
            End If
        End Function

        ''' <summary>
        ''' Retrieve all plugin instances ordered by their
        ''' <see cref="IPlugin.CustomID"/> properties.
        ''' </summary>
        Public Shared Function [GetPlugins]() As IEnumerable(Of IPlugin)
            ' Ordering by CustomID makes the sequence, and therefore Hash, independent of
            ' registration order.
            Return PluginTypes.Values.OrderBy(Function(plugin As IPlugin) plugin.CustomID)
        End Function

        ''' <summary>
        ''' Registers the specified plugin, or throw an exception
        ''' if the plugin already exists.
        ''' </summary>
        ''' <param name="plugin">The plugin to register.</param>
        Public Shared Sub Register(ByVal plugin As IPlugin)
            ' A null CustomID makes the dictionary lookups throw ArgumentNullException.
            Dim key As String = plugin.CustomID
            Dim type As String = plugin.GetType().FullName
            ' Both keys are checked before either is written, so a rejected plugin leaves both
            ' indexes unchanged.
            If PluginIDs.ContainsKey(key) Then
                Throw New InvalidOperationException($"Plugin already registered: {key}")
            End If
            If PluginTypes.ContainsKey(type) Then
                Throw New InvalidOperationException($"Plugin already registered: {type}")
            End If
            PluginIDs(key) = plugin
            PluginTypes(type) = plugin
        End Sub

        ''' <summary>
        ''' Updates the <see cref="Hash"/> property with the hash
        ''' calculated by iterating on every registered plugin.
        ''' </summary>
        Public Shared Sub UpdateHash()
            ' Only CustomID and Version feed the hash. Plugins that differ in anything else
            ' produce the same fingerprint.
            Using hasher As New IncrementalHash(Crypto.CreateHMAC())
                For Each p As IPlugin In PluginRegistry.GetPlugins()
                    hasher.Apply(p.CustomID)
                    hasher.Apply(p.Version.ToString())
                Next p
                Hash = hasher.GetHash()
            End Using
        End Sub

#End Region

    End Class

End Namespace
