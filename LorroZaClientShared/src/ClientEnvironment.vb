' Gathers application-wide values as shared read-only properties, each fetched from a binder class
' through GlobalBindings, or through ContextBindings for the user. Reading a property can
' therefore run a service call, or raise a configuration error, inside that binder. The directory
' properties feed EnsureDirectories and the readiness checks, which hand the paths to the base
' class helpers.
Imports System.IO
Imports LorroZa.Client.Shared.Environment
Imports Sydatra.Client.Environment
Imports Sydatra.Services.Plugins


Public Class ClientEnvironment : Inherits Sydatra.Client.Environment.ClientEnvironment

    ''' <summary>
    ''' Every member here is Shared, and the private constructor keeps callers from creating
    ''' instances.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#Region "Properties"

    Public Shared ReadOnly Property ApplicationID As String
        Get
            Return GlobalBindings.GetBinding(Of String, ApplicationIdBinder)().Value
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationName As String
        Get
            Return GlobalBindings.GetBinding(Of String, ApplicationNameBinder)().Value
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationUrl As String
        Get
            Return GlobalBindings.GetBinding(Of String, ApplicationUrlBinder)().Value
        End Get
    End Property


    Public Shared ReadOnly Property StorageDirectory As String
        Get
            Return GlobalBindings.GetBinding(Of String, StorageDirectoryBinder)().Value
        End Get
    End Property

    Public Shared ReadOnly Property UploadsDirectory As String
        Get
            Return GlobalBindings.GetBinding(Of String, UploadsDirectoryBinder)().Value
        End Get
    End Property

    Public Shared ReadOnly Property EntityTemplateId() As Integer
        Get
            ' EntityTemplateIdBinder's ShouldAttemptBind returns True only while the value is 0.
            Return GlobalBindings.GetBinding(Of Integer, EntityTemplateIdBinder).Value
        End Get
    End Property


    Public Shared ReadOnly Property RegistrationMode() As LorroZa.Services.Security.RegistrationMode
        Get
            Return GlobalBindings.GetBinding(Of LorroZa.Services.Security.RegistrationMode, RegistrationModeBinder)().Value
        End Get
    End Property

    Public Shared ReadOnly Property PluginsHash() As String
        Get
            Return GlobalBindings.GetBinding(Of String, PluginsHashBinder)().Value
        End Get
    End Property


    Public Shared ReadOnly Property User As User
        Get
            ' Unlike the other properties, this one comes from ContextBindings. UserBinder yields
            ' Nothing when the user service reports an error, so callers must allow for Nothing.
            Return ContextBindings.GetBinding(Of User, UserBinder)().Value
        End Get
    End Property
#End Region

#Region "Methods"

    Public Shared Sub EnsureDirectories()
        ' StorageDirectory is read first, and its binder throws RepositoryNotSetException when the
        ' repository has no root path.
        EnsureDirectory(StorageDirectory)
        EnsureDirectory(UploadsDirectory)
        EnsureDirectory(WorkingDirectory)
    End Sub


    Public Shared Function IsStorageDirectoryReady() As Boolean
        Return IsDirectoryReady(StorageDirectory)
    End Function

    Public Shared Function IsUploadsDirectoryReady() As Boolean
        Return IsDirectoryReady(UploadsDirectory)
    End Function

    Private Shared Function GetUploadsDirectoryPath() As String
        Dim value As String = Nothing

        If IsDirectorySpecified(WorkingDirectory) Then
            value = Path.Combine(WorkingDirectory, "uploads")
        End If

        Return value
    End Function


#End Region

End Class
