Imports System.Runtime.Serialization
Imports Sydatra.Core

''' <summary>Represents an exception thrown while a report template is read or filled.</summary>
<Serializable()>
Public Class ReportException
    Inherits CoreException

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(format As String, ParamArray args() As Object)
        MyBase.New(format, args)
    End Sub

    Public Sub New(message As String, innerEx As Exception)
        MyBase.New(innerEx, message)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
