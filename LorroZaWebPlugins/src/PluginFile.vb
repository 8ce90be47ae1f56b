' Base class for one file inside a plugin. Subclasses must override Name, Directory and Process,
' because the base versions throw NotImplementedException. From those two overrides it builds the
' source path and a sibling ".t" copy called the transpiled file, checks whether each file exists,
' and exposes a virtual URL for the copy under the plugin's folder.
Imports System.IO

Public Class PluginFile
    Implements IPluginFile

#Region " Constructors "

    Public Sub New(pluginId As String)
        _PluginID = pluginId
        _Environment = New PluginEnvironment(pluginId)
    End Sub

#End Region

#Region " Properties "

    Private _PluginID As String
    Private ReadOnly Property PluginID As String
        Get
            Return _PluginID
        End Get
    End Property


    Public ReadOnly Property Environment As PluginEnvironment Implements IPluginFile.Environment

#End Region

#Region " Methods "

    ''' <summary>
    ''' Every path below depends on Name and Directory, so any member that reads them throws until a
    ''' subclass overrides both.
    ''' </summary>
    Public Overridable ReadOnly Property Name As String Implements IPluginFile.Name
        Get
            Throw New NotImplementedException
        End Get
    End Property
    Public Overridable ReadOnly Property Directory As String Implements IPluginFile.Directory
        Get
            Throw New NotImplementedException
        End Get
    End Property
    ''' <summary>
    ''' Uses "/" as the separator whatever Directory contains. File.Exists accepts it on Windows as
    ''' well.
    ''' </summary>
    Public Overridable ReadOnly Property Path As String Implements IPluginFile.Path
        Get
            Return $"{ Me.Directory }/{ Me.Name }"
        End Get
    End Property
    Public ReadOnly Property Exists As Boolean Implements IPluginFile.Exists
        Get
            Return File.Exists(path:=Me.Path)
        End Get
    End Property

    ''' <summary>
    ''' Example: Name "app.js" gives "app.js.t".
    ''' </summary>
    Public ReadOnly Property TranspiledName As String Implements IPluginFile.TranspiledName
        Get
            Return $"{ Me.Name }.t"
        End Get
    End Property
    Public ReadOnly Property PhysicalTranspiledPath As String Implements IPluginFile.PhysicalTranspiledPath
        Get
            Return $"{ Me.Directory }/{ Me.TranspiledName }"
        End Get
    End Property
    ''' <summary>
    ''' The virtual path always sits under the plugin's virtual folder, for example
    ''' "~/plugins/abc/app.js.t", while the physical copy goes into whatever Directory returns.
    ''' </summary>
    Public ReadOnly Property VirtualTranspiledPath As String Implements IPluginFile.VirtualTranspiledPath
        Get
            Return $"{ Me.Environment.VirtualPluginDirectoryPath }/{ Me.TranspiledName }"
        End Get
    End Property
    Public ReadOnly Property TranspiledExists As Boolean Implements IPluginFile.TranspiledExists
        Get
            Return File.Exists(path:=Me.PhysicalTranspiledPath)
        End Get
    End Property

    ''' <summary>
    ''' Must be overridden; the base version throws.
    ''' </summary>
    Public Overridable Sub Process() Implements IPluginFile.Process
        Throw New NotImplementedException
    End Sub

    Protected Sub CreateTranspiledFile()
        ' An existing copy is never refreshed, so later edits to the source reach the copy only
        ' after the old copy is deleted.
        If Me.Exists AndAlso Not Me.TranspiledExists Then File.Copy(sourceFileName:=Me.Path, destFileName:=Me.PhysicalTranspiledPath)
    End Sub

    Protected Function GetContent() As String
        ' Reads the whole source file at once and throws if it is missing.
        Return File.ReadAllText(path:=Me.Path)
    End Function

#End Region

End Class
