' Gives a folder ID and the set of expanded node IDs for a tree request.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Resources
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class TreeNodeRequest
#Region " Properties "

    <DataMember>
    Public Property FolderID As Guid?

    ''' <summary>
    ''' Starts empty, not Nothing, when the request is built in code.
    ''' </summary>
    <DataMember>
    Public Property Expanded As New GuidCollection

#End Region

  End Class
End Namespace
