' Names the resources to pack and an optional FolderID.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Resources
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class PackRequest
#Region " Properties "
    ''' <summary>
    ''' The initializer gives a non-null, empty collection to requests built in code.
    ''' </summary>
    <DataMember>
    Public Property ResourceIDs As New GuidCollection


    <DataMember>
    Public Property FolderID As Guid?
    
#End Region
  End Class
End Namespace
