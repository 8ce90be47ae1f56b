' Contracts for processes and process keys, both extending ProcessNodeDTO with entity-type and
' state fields. Processes also have a list form whose entries serialize as Process elements.
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Processes

   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessDTO

      Inherits ProcessNodeDTO

#Region " Properties "

      ''' <summary>
      ''' Unlike on keys and decisions, EntityTypeID is nullable here, so a process need not be
      ''' bound to an entity type.
      ''' </summary>
      <DataMember()>
      Public Property EntityTypeID As Integer?

      <DataMember()>
      Public Property EntityTypeName As String

      <DataMember()>
      Public Property IsActive As Boolean

#End Region

   End Class

   <CollectionDataContract(ItemName:="Process", [Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessCollection

      Inherits List(Of ProcessDTO)

   End Class

   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessKeyDTO

      Inherits ProcessNodeDTO

#Region " Properties "

      <DataMember()>
      Public Property EntityTypeID As Integer

      ''' <summary>
      ''' The folder list and the HiddenFoldersEnabled flag are separate members, so the list can be
      ''' filled while the flag is off.
      ''' </summary>
      <DataMember()>
      Public Property HiddenFolderIDs As IntegerCollection

      <DataMember()>
      Public Property HiddenFoldersEnabled As Boolean

#End Region

   End Class

End Namespace
