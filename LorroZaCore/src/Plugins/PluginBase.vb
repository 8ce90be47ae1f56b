' Base for plugins: the constructor checks and trims identity values and takes the version from
' the derived class's assembly. InitPluginData then writes that identity to a stored plugin record
' and reports whether this run is an install or an upgrade. Derived classes must set Icon and
' IsEnabled before calling InitPluginData, since it copies both into the record. ExecuteScript
' splits SQL text on GO lines and runs each batch through ExecuteSQL on the current session.
Option Strict On

Imports System.IO
Imports System.Reflection
Imports System.Text

Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Plugins
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging

Namespace Plugins

  ''' <summary>
  ''' Provides base implementation for platform plugin interface.
  ''' </summary>
  Public MustInherit Class PluginBase
    Implements IPlugin

    Private _customID As String
    Private _name As String
    Private _desc As String
    Private _icon As String
    Private _isEnabled As Boolean
    Private _maxPlatform As Version
    Private _minPlatform As Version
    Private _pluginID As Guid?
    Private _version As Version

    Public Property CustomID As String Implements IPlugin.CustomID
      Get
        Return _customID
      End Get
      Private Set(ByVal value As String)
        ' Blank ids are rejected, and the value is stored trimmed, so "  abc " becomes "abc".
        If String.IsNullOrWhiteSpace(value) Then
          Throw New ArgumentNullException("CustomID")
        End If
        _customID = value.Trim
      End Set
    End Property

    Public Property Name As String Implements IPlugin.Name
      Get
        Return _name
      End Get
      Private Set(ByVal value As String)
        If String.IsNullOrWhiteSpace(value) Then
          Throw New ArgumentNullException("Name")
        End If
        _name = value.Trim
      End Set
    End Property

    Public Property Description As String Implements IPlugin.Description
      Get
        Return _desc
      End Get
      Protected Set(ByVal value As String)
        _desc = value.TrimOrNull
      End Set
    End Property

    Public Property Icon As String Implements IPlugin.Icon
      Get
        Return _icon
      End Get
      Protected Set(ByVal value As String)
        _icon = value.TrimOrNull
      End Set
    End Property

    Public Property IsEnabled As Boolean Implements IPlugin.IsEnabled
      Get
        Return _isEnabled
      End Get
      Protected Set(ByVal value As Boolean)
        _isEnabled = value
      End Set
    End Property

    Public Property MaxPlatform As Version Implements IPlugin.MaxPlatform
      Get
        Return _maxPlatform
      End Get
      Protected Set(ByVal value As Version)
        _maxPlatform = value
      End Set
    End Property

    Public Property MinPlatform As Version Implements IPlugin.MinPlatform
      Get
        Return _minPlatform
      End Get
      Protected Set(ByVal value As Version)
        _minPlatform = value
      End Set
    End Property

    Public Property PluginID As Guid?
      Get
        Return _pluginID
      End Get
      Private Set(ByVal value As Guid?)
        _pluginID = value
      End Set
    End Property

    Public Property Version As Version Implements IPlugin.Version
      Get
        Return _version
      End Get
      Private Set(ByVal value As Version)
        If value Is Nothing Then
          Throw New ArgumentNullException("Version")
        End If
        _version = value
      End Set
    End Property

    Protected ReadOnly Log As ILog = LogManager.GetLogger(Me)

    ''' <summary>
    ''' CustomID and Name throw on blank values, so construction fails before Version is read.
    ''' </summary>
    Protected Sub New(ByVal customID As String, ByVal name As String, Optional ByVal description As String = Nothing)
      Me.CustomID = customID
      Me.Name = name
      Me.Description = description
      ' GetType returns the derived type, so the version is read from the plugin's own assembly,
      ' not this one.
      Me.Version = GetVersion()
    End Sub

    ''' <summary>
    ''' When overridden in a derived class, performs platform startup initialization.
    ''' </summary>
    Protected Overridable Sub InitPlugin() Implements IPlugin.InitPlugin
      '-- do nothing
    End Sub

    Protected Function InitPluginData() As PluginData
      Dim isInstall As Boolean
      Dim isUpgrade As Boolean
      Return InitPluginData(isInstall, isUpgrade)
    End Function

    Protected Function InitPluginData(ByRef install As Boolean, ByRef upgrade As Boolean) As PluginData
      install = False
      upgrade = False

      ' The record is keyed by CustomID; when none is stored, a new one is created and reported as
      ' an install.
      Dim plugin As PluginData = PluginData.Load(Me.CustomID)
      If plugin Is Nothing Then
        install = True
        plugin = New PluginData(Me.CustomID, Me.Name, Me.Version)
      Else
        ' Only a strictly newer version counts as an upgrade: stored 1.2 with current 1.3 sets
        ' upgrade, while an equal or older version leaves it False but still overwrites the stored
        ' version.
        If Me.Version > plugin.Version Then
          upgrade = True
        End If
        plugin.Name = Me.Name
        plugin.Version = Me.Version
      End If

      plugin.Description = Me.Description
      plugin.Icon = Me.Icon
      plugin.IsEnabled = Me.IsEnabled
      ' Each call marks the record registered and persists it before its Id is copied to PluginID.
      plugin.IsRegistered = True
      plugin.Persist()
      Me.PluginID = plugin.Id
      Return plugin
    End Function

    Protected Sub ExecuteScript(ByVal name As String, ByVal script As String)
      Dim sql As StringBuilder = New StringBuilder()
      Dim validator As StringBuilder = New StringBuilder()

      Using reader As StringReader = New StringReader(script)
        Do
          Dim line As String = reader.ReadLine()
          If line Is Nothing Then Exit Do
          Dim trimmed As String = line.Trim()
          ' Only a line that is GO by itself, ignoring case and surrounding spaces, ends a batch;
          ' GO inside other text stays part of the SQL.
          If String.Equals(trimmed, "GO", StringComparison.OrdinalIgnoreCase) Then
            '-- execute sql and reset
            If sql.Length > 0 Then
              Dim tsql As String = sql.ToString().Trim()
              ' Batches holding only whitespace are skipped rather than sent to the database.
              If Not String.IsNullOrWhiteSpace(tsql) Then
                ExecuteSQL(tsql)
              End If
            End If
            sql.Clear()
            validator.Clear()
          Else
            sql.AppendLine(line)
            ' The validator holds only the non-blank lines since the last GO, so trailing blank
            ' lines do not count as unterminated SQL.
            If Not String.IsNullOrWhiteSpace(trimmed) Then
              validator.AppendLine(trimmed)
            End If
          End If
        Loop
      End Using

      '-- validate
      If validator.Length > 0 Then
        ' Text after the last GO is never executed and raises this error, but the batches before
        ' it have already run; e.g. the lines A, GO, B run A and then throw.
        Throw New InvalidOperationException(String.Format("Missing 'GO' in script: {0}", name))
      End If
    End Sub

    Protected Sub ExecuteSQL(ByVal sql As String)
      Using command As IDbCommand = CurrentSession.CreateCommand(sql, True)
        command.ExecuteNonQuery()
      End Using
    End Sub

#Region " Implementation "

    Private Function GetVersion() As Version
      Dim asm As Assembly = Me.[GetType]().Assembly
      Dim fileVersion As Version = asm.GetFileVersion()
      Return If(fileVersion <= New Version("0.0.0.0"), asm.GetBaseVersion(), fileVersion)
    End Function

#End Region

  End Class

End Namespace
