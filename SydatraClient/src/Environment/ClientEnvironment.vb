Imports System.IO
Imports System.Collections

Namespace Environment

    ''' <summary>
    ''' The client's view of its environment: the values that the application's binders give
    ''' (Initialize), the paths and URLs derived from them, and the application's assemblies.
    ''' </summary>
    Public Class ClientEnvironment

        ''' <summary>
        ''' How users sign in. The binders give Local, Windows or AzureAD; the other names are the
        ''' names that parts of the client use for the same modes.
        ''' </summary>
        Public Enum AuthenticationModes
            Local = 0
            Windows = 1
            AzureAD = 2
            ''' <summary>Forms sign-in checked against the directory; no binder gives it.</summary>
            ActiveDirectoryForms = 3

            LocalAuthentication = Local
            SIMPLE_AUTH = Local
            Forms = Local
            WindowsAuthentication = Windows
            WindowsIntegrated = Windows
            WINDOWS_AUTH = Windows
            ActiveDirectory = Windows
            ''' <summary>The principal arrives signed in by the host (Windows).</summary>
            Authenticated = Windows
            AzureAuthentication = AzureAD
        End Enum

        Private Shared _package As BindingPackage
        Private Shared _items As Func(Of IDictionary)
        Private Shared ReadOnly _assemblies As New AssemblyCatalog

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' items gives the dictionary of the current request, where Context values are held.
        ''' </summary>
        Public Shared Sub Initialize(items As Func(Of IDictionary), package As BindingPackage)
            _items = items
            _package = package
        End Sub

        Friend Shared ReadOnly Property Package As BindingPackage
            Get
                If _package Is Nothing Then Throw New InvalidOperationException("The client environment is not initialized.")
                Return _package
            End Get
        End Property

        Friend Shared ReadOnly Property ContextItems As IDictionary
            Get
                If _items Is Nothing Then Return Nothing
                Return _items.Invoke()
            End Get
        End Property

        ''' <summary>
        ''' Forgets every value bound so far, so that each is fetched again (after a setting
        ''' that they derive from has changed).
        ''' </summary>
        Public Shared Sub Refresh()
            Package.Globals.Clear()
            Package.Context.Clear()
        End Sub

#Region "Properties"

        Public Shared ReadOnly Property Assemblies As AssemblyCatalog
            Get
                Return _assemblies
            End Get
        End Property

        Public Shared ReadOnly Property AuthenticationMode As AuthenticationModes
            Get
                Return GlobalBindings.GetBinding(Of AuthenticationModes, AuthenticationModeBinding)().Value
            End Get
        End Property

        Public Shared ReadOnly Property BinDirectory As String
            Get
                Return GlobalBindings.GetBinding(Of String, BinDirectoryBinding)().Value
            End Get
        End Property

        Public Shared ReadOnly Property RootDirectory As String
            Get
                Return GlobalBindings.GetBinding(Of String, RootDirectoryBinding)().Value
            End Get
        End Property

        ''' <summary>
        ''' The application's virtual directory without slashes ("" at the site's root).
        ''' </summary>
        Public Shared ReadOnly Property VirtualDirectory As String
            Get
                Return GlobalBindings.GetBinding(Of String, VirtualDirectoryBinding)().Value
            End Get
        End Property

        Public Shared ReadOnly Property WorkingDirectory As String
            Get
                Return GlobalBindings.GetBinding(Of String, WorkingDirectoryBinding)().Value
            End Get
        End Property

        Public Shared ReadOnly Property PrincipalName As String
            Get
                Return ContextBindings.GetBinding(Of String, PrincipalNameBinding)().Value
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' "~/Hub/Home" gives "/Hub/Home" at the site's root and "/App/Hub/Home" under the virtual
        ''' directory App; other URLs are returned as they are.
        ''' </summary>
        Public Shared Function ResolveUrl(url As String) As String
            If url Is Nothing OrElse Not url.StartsWith("~") Then Return url
            Dim root = If(String.IsNullOrEmpty(VirtualDirectory), "", "/" & VirtualDirectory.Trim("/"c))
            Dim rest = url.Substring(1)
            If Not rest.StartsWith("/") Then rest = "/" & rest
            Return root & rest
        End Function

        ''' <summary>
        ''' "~\application\config" gives that folder under the root directory; other paths are
        ''' returned as they are.
        ''' </summary>
        Public Shared Function ResolvePath(path As String) As String
            If path Is Nothing OrElse Not path.StartsWith("~") Then Return path
            Dim rest = path.Substring(1).TrimStart("\"c, "/"c).Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("/"c, IO.Path.DirectorySeparatorChar)
            Return IO.Path.Combine(RootDirectory, rest)
        End Function

        Public Shared Function IsDirectorySpecified(path As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(path)
        End Function

        Public Shared Function IsDirectoryReady(path As String) As Boolean
            Return IsDirectorySpecified(path) AndAlso Directory.Exists(path)
        End Function

        Public Shared Sub EnsureDirectory(path As String)
            If IsDirectorySpecified(path) AndAlso Not Directory.Exists(path) Then Directory.CreateDirectory(path)
        End Sub

        ''' <summary>
        ''' False also where the working directory is not set (its binder throws).
        ''' </summary>
        Public Shared Function IsWorkingDirectoryReady() As Boolean
            Try
                Return IsDirectoryReady(WorkingDirectory)
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
