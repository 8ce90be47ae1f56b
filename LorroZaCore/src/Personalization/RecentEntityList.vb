' Concrete recent-items list for entities: the size cap comes from a system setting, and ids are
' resolved in one query to id, name and description rows, which the base class uses to build its
' results.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports NHibernate
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Framework

Namespace Personalization

  <CollectionDataContract(Namespace:="http://schemas.example/v5.2/Core", ItemName:="Entity")>
  Public NotInheritable Class RecentEntityList
    Inherits RecentItemsList

    Protected Overrides Function GetMaxSize() As Integer
      Return SystemSetting.GetIntegerValue("user.history.lastviewed.entity.maxcount")
    End Function

    Protected Overrides Function GetValueMap() As Dictionary(Of Integer, ItemDTO)
      Dim map As Dictionary(Of Integer, ItemDTO) = New Dictionary(Of Integer, ItemDTO)
      ' Returns before querying when there are no ids to put in the IN list.
      If Items.Count = 0 Then
        Return map
      End If
      Dim query As IQuery = CurrentSession.CreateQuery("select Id, Name, Description from EntityBase where Id in (:ids)", CacheRegion.EntityLight)
      query.SetParameterList("ids", Items)
      For Each item As Object() In query.List(Of Object())
        Dim id As Integer = CType(item(0), Integer)
        Dim name As String = CType(item(1), String)
        Dim desc As String = CType(item(2), String)
        ' Ids that the query does not return stay absent from the map, so GetValues drops them
        ' from the list.
        map.Item(id) = New ItemDTO With {.ID = id, .Name = name, .Description = desc}
      Next item
      Return map
    End Function

  End Class

End Namespace
