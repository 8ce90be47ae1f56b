' Exceptions for an environment that lacks a required setting: a MustInherit base that takes a
' message, and two subclasses whose messages come from Environment resources.
Imports System.Web

Public MustInherit Class EnvironmentException : Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class RepositoryNotSetException : Inherits EnvironmentException

    Public Sub New()
        MyBase.New(Web.Resources.Environment.REPOSITORY_NOT_SET)
    End Sub

End Class


Public Class WorkingDirectoryNotSetException : Inherits EnvironmentException

    Public Sub New()
        MyBase.New(Web.Resources.Environment.WORKING_DIRECTORY_NOT_SET)
    End Sub

End Class
