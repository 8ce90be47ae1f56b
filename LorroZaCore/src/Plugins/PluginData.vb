' Stores a plugin's record: a required, trimmed custom ID and name, an optional description and
' icon, enabled and registered flags, a version kept as text, and settings kept as bytes encoded
' with TextEncoding.UTF8. The public constructor goes through the validating setters, so a record
' built with it cannot have a blank ID or name, while the protected parameterless constructor
' skips those checks. Version and settings are typed wrappers over the protected storage
' properties VersionX and Settings, which hold the raw persisted form. Init runs its named query
' inside its own DataSession, while List and Load open no session themselves.
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports System.Text

Namespace Plugins

    Public Class PluginData
        Inherits AuditInfoBase(Of PluginData, Guid)

        Public Overridable Property CustomID As String
            Get
                Return _customID
            End Get
            Protected Set(value As String)
                ' Blank or whitespace-only IDs are rejected; otherwise surrounding spaces are
                ' removed, so "  abc " is stored as "abc". Because the setter is protected,
                ' outside code can set the ID only through the constructor.
                If String.IsNullOrWhiteSpace(value) Then
                    Throw New ArgumentNullException("CustomID")
                End If
                _customID = value.Trim()
            End Set
        End Property
        Private _customID As String

        Public Overridable Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                ' Same rule as CustomID, but the setter is public; a rejected assignment throws
                ' before the field is touched, so the previous name stays in place.
                If String.IsNullOrWhiteSpace(value) Then
                    Throw New ArgumentNullException("Name")
                End If
                _name = value.Trim()
            End Set
        End Property
        Private _name As String

        Public Overridable Property Description As String
            Get
                Return _desc
            End Get
            Set(value As String)
                _desc = value.TrimOrNull()
            End Set
        End Property
        Private _desc As String

        Public Overridable Property Icon As String
            Get
                Return _icon
            End Get
            Set(value As String)
                _icon = value.TrimOrNull()
            End Set
        End Property
        Private _icon As String

        Public Overridable Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                _IsEnabled = value
            End Set
        End Property
        Private _IsEnabled As Boolean

        Public Overridable Property IsRegistered As Boolean
            Get
                Return _IsRegistered
            End Get
            Set(value As Boolean)
                _IsRegistered = value
            End Set
        End Property
        Private _IsRegistered As Boolean

        Public Overridable Property Version As Version
            Get
                ' No stored text gives Nothing rather than an exception; otherwise the text is
                ' parsed by System.Version, so malformed stored text throws on read.
                If VersionX Is Nothing Then Return Nothing
                Return New Version(VersionX)
            End Get
            Set(value As Version)
                ' Stores the version's text form: Version(1, 2) is kept as "1.2" and reads back
                ' with Major 1, Minor 2 and Build -1. The value must not be Nothing, since
                ' ToString is called on it.
                VersionX = value.ToString()
            End Set
        End Property

        Protected Overridable Property Settings As Byte()
            Get
                Return _Settings
            End Get
            Set(value As Byte())
                _Settings = value
            End Set
        End Property
        Private _Settings As Byte()

        Protected Overridable Property VersionX As String
            Get
                Return _VersionX
            End Get
            Set(value As String)
                _VersionX = value
            End Set
        End Property
        Private _VersionX As String

        ''' <summary>
        ''' Leaves every field unset and bypasses the CustomID and Name checks.
        ''' </summary>
        Protected Sub New()
        End Sub

        Public Sub New(customID As String, name As String, ver As Version)
            ' Each assignment goes through its property setter, so trimming and blank checks
            ' apply, and an invalid argument throws before the later properties are set.
            Me.CustomID = customID
            Me.Name = name
            Me.Version = ver
        End Sub

        Public Overridable Function GetSettings() As String
            ' Absent settings read back as an empty string, not Nothing.
            If Settings Is Nothing Then Return String.Empty
            Return TextEncoding.UTF8.GetString(Settings)
        End Function

        Public Overridable Sub SetSettings(value As String)
            ' Whitespace-only text clears the bytes, so SetSettings("  ") followed by GetSettings
            ' returns an empty string.
            If String.IsNullOrWhiteSpace(value) Then
                Settings = Nothing
            Else
                Settings = TextEncoding.UTF8.GetBytes(value)
            End If
        End Sub

        Public Shared Sub Init()
            ' The DataSession is disposed as soon as the named query has executed.
            Using New DataSession()
                GetQuery("PluginData.Init").Execute()
            End Using
        End Sub

        Public Shared Function List() As System.Collections.Generic.IEnumerable(Of PluginData)
            Return GetQuery("PluginData.List").List(Of PluginData)()
        End Function

        Public Shared Function Load(customID As String) As PluginData
            ' Delegates the lookup by custom ID to CustomX.Load; unlike Init, no session is opened
            ' here.
            Return CustomX.Load(Of PluginData)(customID)
        End Function

    End Class

End Namespace
