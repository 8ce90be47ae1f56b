' Data contract for an extension definition.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ExtensionDTO

    ''' <summary>
    ''' ID is nullable, so an extension with no ID yet can be sent.
    ''' </summary>
    <DataMember()> Public Property ID As Integer?
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property Description As String
    <DataMember()> Public Property CustomID As String
    <DataMember()> Public Property DatabaseName As String
    ''' <summary>
    ''' IsListData is a flag.
    ''' </summary>
    <DataMember()> Public Property IsListData As Boolean

  End Class

End Namespace
