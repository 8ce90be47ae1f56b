Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Data.Audit

''' <summary>
''' Provides information about the current assembly environment.
''' </summary>
Public NotInheritable Class Application
    ''' <summary>
    ''' Keys into Settings.SystemSetting. ID, Name and URL are read from there on every access
    ''' and are not cached in this class.
    ''' </summary>
    Private Const APPLICATION_ID As String = "sys.application.id"
    Private Const APPLICATION_NAME As String = "sys.application.name"
    Private Const APPLICATION_URL As String = "sys.application.url"

    Private Shared _appPath As String
    Private Shared _configPath As String
    Private Shared _requestURL As String
    Private Shared _virtualPath As String

    ''' <summary>
    ''' Gets the string to identify this instance of the application.
    ''' </summary>
    Public Shared Property ID As String
        Get
            Return Settings.SystemSetting.GetStringValue(APPLICATION_ID)
        End Get
        Friend Set(value As String)
            Settings.SystemSetting.SetStringValue(APPLICATION_ID, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the string to identify this instance of the manage application.
    ''' </summary>
    Public Shared ReadOnly Property ManageID As String
        Get
            ' Derived from ID. For example, ID "sales" gives "sales-manage". When ID is
            ' Nothing, VB concatenation treats it as empty and the result is "-manage".
            Return Application.ID & "-manage"
        End Get
    End Property

    ''' <summary>
    ''' Gets a string containing the name of the application.
    ''' </summary>
    Public Shared ReadOnly Property Name As String
        Get
            Return Settings.SystemSetting.GetStringValue(APPLICATION_NAME)
        End Get
    End Property

    ''' <summary>
    ''' Identifies the product suite.
    ''' </summary>
    Public Shared ReadOnly ProductID As Guid = New Guid("E7EAB5AB-53FC-4186-BAB9-CC05218A5799")

    ''' <summary>
    ''' Gets or sets the path to the application directory.
    ''' </summary>
    Public Shared Property Path As String
        Get
            'Defaults to the working directory of the application.
            Return If(_appPath, Environment.CurrentDirectory)
        End Get
        Set(value As String)
            ' Whitespace-only input also resets the path. Setting Path also changes the
            ' default ConfigPath, unless ConfigPath was set itself. For example, Path "C:\app"
            ' gives ConfigPath "C:\app\application\config".
            If [String].IsNullOrWhiteSpace(value) Then
                'Setting to null or [String].Empty will reset to the default value.
                _appPath = Nothing
            Else
                'Ensure full path is set.
                _appPath = System.IO.Path.GetFullPath(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the path to the application configuration directory.
    ''' </summary>
    Public Shared Property ConfigPath As String
        Get
            ' Defaults to the configuration directory within the application directory,
            ' or to the working directory if no application directory is set.
            Return If(_configPath, If(_appPath Is Nothing, Environment.CurrentDirectory, System.IO.Path.Combine(_appPath, "application", "config")))
        End Get
        Set(value As String)
            ' Whitespace-only input also resets. A relative value is resolved against the
            ' current directory at the time of the call, not later.
            If [String].IsNullOrWhiteSpace(value) Then
                'Setting to null or [String].Empty will reset to the default value.
                _configPath = Nothing
            Else
                'Ensure full path is set.
                _configPath = System.IO.Path.GetFullPath(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the request URL for the application root.
    ''' </summary>
    Public Shared Property RequestURL As String
        Get
            ' Defaults to the machine name and the virtual path.
            Return If(_requestURL, [String].Format("http://{0}/{1}", Environment.MachineName, Application.VirtualPath))
        End Get
        Set(value As String)
            _requestURL = StringExtensions.TrimOrNull(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the URL to the application root.
    ''' </summary>
    Public Shared ReadOnly Property URL As String
        Get
            ' A stored URL setting takes precedence over RequestURL.
            Dim value As String = Settings.SystemSetting.GetStringValue(APPLICATION_URL)
            ' A missing or whitespace-only setting falls back to RequestURL.
            Return If([String].IsNullOrWhiteSpace(value), Application.RequestURL, value)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the virtual application base path for resources.
    ''' </summary>
    Public Shared Property VirtualPath As String
        Get
            'Defaults to <see cref="String.Empty"/> to use root path.
            Return If([String].IsNullOrWhiteSpace(_virtualPath), [String].Empty, _virtualPath)
        End Get
        Set(value As String)
            ' The value is stored exactly as given, with no slash added or removed. RequestURL
            ' and ServerInfo.GetHostPath concatenate it as is.
            If [String].IsNullOrWhiteSpace(value) Then
                'Setting to null or [String].Empty will reset to the default value.
                _virtualPath = Nothing
            Else
                'Any value may be used.
                _virtualPath = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' All members are Shared, so no instance is needed.
    ''' </summary>
    Private Sub New()
        ' Cannot create instance.
    End Sub

    ''' <summary>
    ''' Formats the given filename root with a timestamp.
    ''' </summary>
    ''' <param name="name">The filename, without the extension, to format.</param>
    ''' <param name="ext">The extension, without the period, to set.</param>
    ''' <returns>The formatted filename.</returns>
    Public Shared Function FormatFileName(name As String, ext As String) As String
        ' Uses local time with one-second resolution, so two calls in the same second return
        ' the same name. For example, ("export", "csv") gives "export_yyyy_MM_dd_HH_mm_ss.csv"
        ' with the current values.
        Return name & System.IO.Path.ChangeExtension([String].Format("_{0:yyyy_MM_dd_HH_mm_ss}", Date.Now), ext)
    End Function

    ''' <summary>
    ''' Get the assembly product name.
    ''' </summary>
    ''' <returns>The product name, or null if an error occurred.</returns>
    Public Shared Function GetProductName() As String
        Return GetAssembly().GetProductName()
    End Function

    ''' <summary>
    ''' Gets the assembly version.
    ''' </summary>
    ''' <param name="type">A type of the assembly to read, or Nothing for this part's assembly.</param>
    ''' <returns>The assembly version.</returns>
    Public Shared Function GetVersion(Optional ByVal type As Type = Nothing) As Version
        Dim assembly As Assembly = If(type Is Nothing, GetAssembly(), type.Assembly)
        Dim version As Version = assembly.GetFileVersion()
        If version <= New Version("0.0.0.0") Then
            Return assembly.GetBaseVersion()
        Else
            Return version
        End If
    End Function

    ''' <summary>
    ''' Gets the assembly base version.
    ''' </summary>
    ''' <returns>The assembly base version.</returns>
    Public Shared Function GetBaseVersion() As Version
        Return GetAssembly().GetBaseVersion()
    End Function

    ''' <summary>
    ''' Initializes the assembly loader in a command line environment.
    ''' </summary>
    ''' <param name="connectionString">The connection string, or null to use the database name provided.</param>
    Public Shared Sub InitCLI(Optional connectionString As String = Nothing)
        ' These steps must run first. The DataSession opened below depends on the session
        ' factory that InitFactory builds.
        Call AssemblyLoader.Init()
        Call Canvas.Element.RegisterKnownTypes()
        Call SessionManager.InitFactory(connectionString)

        Using CurrentUser.AsSystem()
            Using New DataSession
                ' The check can be switched off in the app settings (see
                ' Database.CheckVersion).
                If Database.CheckVersion() Then
                    Dim version As Version = GetVersion()
                    ' A build whose version equals its base version skips the database
                    ' comparison. This includes a build with no file version, because
                    ' GetVersion then returns the base version.
                    If version <> GetBaseVersion() Then
                        Dim dbvers As Version = Database.GetVersion()
                        If version <> dbvers Then
                            Throw New NotSupportedException([String].Format("Database version {0} not supported.", dbvers))
                        End If
                    End If
                End If
                ' Audit and settings initialization come after the version check, so a version
                ' mismatch throws before any of them is applied.
                Call Database.InitAudit()
                Call Settings.SystemSetting.Init()
                Call Files.DocumentType.InitDefault()
            End Using
        End Using
    End Sub

    Friend Shared Function LoadContent(path As String) As String
        ' Resources are resolved against the assembly that contains Application.
        Return ResourceLoader.GetContent(Of Application)(path)
    End Function

    Friend Shared Function LoadDocument(path As String) As XDocument
        Return ResourceLoader.GetDocument(Of Application)(path)
    End Function

    Private Shared Function GetAssembly() As Assembly
        ' The version and product lookups of this class refer to this assembly, not the entry
        ' assembly, unless GetVersion is given a type.
        Return GetType(Application).Assembly
    End Function
End Class
