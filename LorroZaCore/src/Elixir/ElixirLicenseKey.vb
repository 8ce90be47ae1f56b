Imports System.Text

Namespace Elixir

  ''' <summary>
  ''' The licence key names an installation to the licence server: its client ID and instance ID,
  ''' joined and Base64-encoded. It grants nothing itself; licences come signed from the server.
  ''' </summary>
  Public NotInheritable Class ElixirLicenseKey

    Private Const SEPARATOR As Char = "|"c

    Private Sub New()
    End Sub

    Public Shared Function Encode(clientID As String, instanceID As String) As String
      If String.IsNullOrWhiteSpace(clientID) Then Throw New ArgumentNullException(NameOf(clientID))
      If String.IsNullOrWhiteSpace(instanceID) Then Throw New ArgumentNullException(NameOf(instanceID))
      Return Convert.ToBase64String(Encoding.UTF8.GetBytes(clientID & SEPARATOR & instanceID))
    End Function

    ''' <summary>
    ''' The IDs a key holds; a key that is not one throws FormatException.
    ''' </summary>
    Public Shared Sub Decode(licenseKey As String, ByRef clientID As String, ByRef instanceID As String)
      If String.IsNullOrWhiteSpace(licenseKey) Then Throw New FormatException("License key is required.")
      Dim parts = Encoding.UTF8.GetString(Convert.FromBase64String(licenseKey.Trim())).Split(SEPARATOR)
      If parts.Length <> 2 OrElse String.IsNullOrWhiteSpace(parts(0)) OrElse String.IsNullOrWhiteSpace(parts(1)) Then
        Throw New FormatException("Invalid license key.")
      End If
      clientID = parts(0)
      instanceID = parts(1)
    End Sub

  End Class

End Namespace
