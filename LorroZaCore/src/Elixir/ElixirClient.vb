Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Namespace Elixir

  ''' <summary>
  ''' Calls the licence server at the settings' ServerURL for this installation (its ElixirData):
  ''' GET with the licence key in the query, POST with the data as JSON; the server answers an
  ''' encoded ElixirResult. It also builds the links that the user follows to the server.
  ''' A call that fails (no answer, an error status, an answer that does not decode) returns False
  ''' with the reason as the result's Content, and is handed to the exception callback.
  ''' </summary>
  Public NotInheritable Class ElixirClient

    Private ReadOnly ServerURL As String
    Private ReadOnly Data As ElixirData
    Private ReadOnly OnException As Action(Of Exception, String, String)

    ''' <param name="onException">Called with the error, its message and the URL; may be Nothing.</param>
    Public Sub New(serverURL As String, data As ElixirData, onException As Action(Of Exception, String, String))
      Me.ServerURL = serverURL
      Me.Data = data
      Me.OnException = onException
    End Sub

    ''' <summary>
    ''' The server's URL for the action, with the licence key of the installation when
    ''' <paramref name="addKey"/> is True.
    ''' </summary>
    Public Function CreateURL(action As ElixirAction, addKey As Boolean) As String
      Dim url As String = ServerURL.TrimEnd("/"c) & "/" & action.ToString().ToLowerInvariant()
      If addKey Then url &= "?key=" & Uri.EscapeDataString(ElixirLicenseKey.Encode(Data.ClientID, Data.InstanceID))
      Return url
    End Function

    Public Function TryHttpGet(action As ElixirAction, ByRef result As ElixirResult) As Boolean
      Return TrySend(action, True, result)
    End Function

    Public Function TryHttpPost(action As ElixirAction, ByRef result As ElixirResult) As Boolean
      Return TrySend(action, False, result)
    End Function

    Private Function TrySend(action As ElixirAction, isGet As Boolean, ByRef result As ElixirResult) As Boolean
      Dim url As String = CreateURL(action, isGet)
      Try
        Using client As New WebClient With {.Encoding = Encoding.UTF8}
          Dim text As String
          If isGet Then
            text = client.DownloadString(url)
          Else
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            text = client.UploadString(url, JsonConvert.SerializeObject(Data))
          End If
          result = ElixirResult.Decode(text)
        End Using
        Return True
      Catch ex As Exception
        Dim message As String = String.Format("{0} failed: {1}", action, ex.Message)
        result = New ElixirResult With {.Content = message}
        OnException?.Invoke(ex, message, url)
        Return False
      End Try
    End Function

  End Class

End Namespace
