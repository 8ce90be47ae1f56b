' Core exception that carries a FileRepositoryError, stored as an integer Code.
' CheckConfiguration, IsConfigured and ReplaceFile use it to report configuration and extension
' problems. The message and format arguments go to CoreException, and Code is carried through
' serialization alongside the base data.
Imports System.Runtime.Serialization
Imports Sydatra.Core

<Serializable>
Public Class FileRepositoryException
    Inherits CoreException

#Region " Properties "

    Private _Code As Integer
    Public ReadOnly Property Code As Integer
        Get
            Return _Code
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New(code As FileRepositoryError, msg As String, ParamArray args As Object())
        MyBase.New(msg, args)
        Me._Code = code
    End Sub

    Public Sub New(code As FileRepositoryError, innerEx As Exception, msg As String, ParamArray args As Object())
        MyBase.New(innerEx, msg, args)
        Me._Code = code
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' Reads back the "Code" value that GetObjectData writes, so the code survives a round trip
        ' through serialization.
        Me._Code = info.GetInt32("Code")
    End Sub

#End Region

#Region " Methods "

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        info.AddValue("Code", Me.Code)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

End Class
