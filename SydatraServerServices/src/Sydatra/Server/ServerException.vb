' Exception for server faults that carries a message and an optional inner exception, but no code
' or tags, unlike ServiceException; the format overloads build the message with String.Format.
Imports Sydatra.Server.Services
Namespace Global.Sydatra.Server

  Public NotInheritable Class ServerException
    Inherits Exception

    Public Sub New(message As String)
      MyBase.New(message)
    End Sub

    Public Sub New(format As String, ParamArray args() As Object)
      MyBase.New(String.Format(format, args))
    End Sub

    Public Sub New(innerEx As Exception, message As String)
      MyBase.New(message, innerEx)
    End Sub

    Public Sub New(innerEx As Exception, format As String, ParamArray args() As Object)
      MyBase.New(String.Format(format, args), innerEx)
    End Sub

  End Class


End Namespace
