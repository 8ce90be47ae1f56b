Imports System.Runtime.Serialization

Namespace Elixir

  ''' <summary>
  ''' One user login sent with the statistics: a row of the ElixirStatistics.GetLogins query
  ''' (or of ElixirStatistics.GetLogins.Anonymized, which gives no real user name).
  ''' </summary>
  <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ElixirLoginData

    <DataMember()>
    Public Property UserName As String

    <DataMember()>
    Public Property LoginDate As Date

  End Class

  <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Login")>
  Public NotInheritable Class ElixirLoginCollection
    Inherits List(Of ElixirLoginData)

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(items As IEnumerable(Of ElixirLoginData))
      MyBase.New(items)
    End Sub

  End Class

End Namespace
