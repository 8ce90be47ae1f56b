' Lists the script IDs to delete, built empty or from a sequence.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class DeleteRulesRequest
#Region " Properties "
    <DataMember>
    Public Property ScriptIDs As New GuidCollection

#End Region

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ids As IEnumerable(Of Guid))
      ' Chaining to Me.New runs the ScriptIDs initializer first, so AddRange has a collection to
      ' append to.
      Me.New
      ScriptIDs.AddRange(ids)
    End Sub
  End Class
End Namespace
