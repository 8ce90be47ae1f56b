Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports NHibernate
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Framework

Namespace Personalization

  ''' <summary>
  ''' Each held ID is serialized as a "View" element in the given namespace.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.example/v5.2/Core", ItemName:="View")>
  Public NotInheritable Class RecentViewList
    Inherits RecentItemsList

    Protected Overrides Function GetMaxSize() As Integer
      ' The limit is read from the system setting on every call, so a changed setting applies
      ' without reloading.
      Return SystemSetting.GetIntegerValue("user.history.lastviewed.query.maxcount")
    End Function

    Protected Overrides Function GetValueMap() As Dictionary(Of Integer, ItemDTO)
      Dim map As Dictionary(Of Integer, ItemDTO) = New Dictionary(Of Integer, ItemDTO)
      ' With no IDs held, this returns an empty map without running the query.
      If Items.Count = 0 Then
        Return map
      End If
      Dim query As IQuery = CurrentSession.CreateQuery("select Id, Name, Description from View where Id in (:ids)", CacheRegion.EntityLight)
      query.SetParameterList("ids", Items)
      ' Each row is an object array in select order: Id, Name, Description.
      For Each item As Object() In query.List(Of Object())
        Dim id As Integer = CType(item(0), Integer)
        Dim name As String = CType(item(1), String)
        Dim desc As String = CType(item(2), String)
        ' Indexer assignment overwrites rather than throwing on a repeated ID, and held IDs with
        ' no matching row are simply absent from the map.
        map.Item(id) = New ItemDTO With {.ID = id, .Name = name, .Description = desc}
      Next item
      Return map
    End Function

  End Class

End Namespace
