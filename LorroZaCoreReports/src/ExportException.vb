Imports System.Runtime.Serialization
Imports Sydatra.Core

''' <summary>Represents an exception thrown when a view's results cannot be exported.</summary>
<Serializable()>
Public Class ExportException
    Inherits CoreException

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
