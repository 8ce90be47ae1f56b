' Defines the wire shapes for process decisions. A decision record is built on the shared
' process-node fields, has its own list form, and can carry the target stages it offers. A
' separate request names which decision to run against which entity. Every contract here uses the
' same XML namespace as the other process contracts, so renaming it or any member changes the
' serialized names that existing callers match on.
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.ServiceModel
Imports System.Runtime.Serialization

Imports LorroZa.Services.Rules

Namespace Processes

   ''' <summary>
   ''' Inherits its identity, parent, process and display fields from ProcessNodeDTO, and the
   ''' serializer writes those base members before the ones declared here.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessDecisionDTO

      Inherits ProcessNodeDTO

#Region " Properties "

      <DataMember()>
      Public Property EntityTypeID As Integer

      ''' <summary>
      ''' The expression, target stage and new status references are nullable, so a decision can
      ''' leave any of them unset.
      ''' </summary>
      <DataMember()>
      Public Property ExpressionID As Guid?

      <DataMember()>
      Public Property ExpressionName As String

      <DataMember()>
      Public Property IsAdminOnly As Boolean

      <DataMember()>
      Public Property TagsAdded As StringCollection

      <DataMember()>
      Public Property TagsRemoved As StringCollection

      <DataMember()>
      Public Property TargetKeyIcon As String

      <DataMember()>
      Public Property TargetKeyName As String

      <DataMember()>
      Public Property TargetStageID As Integer?

      <DataMember()>
      Public Property TargetStageName As String

      ''' <summary>
      ''' Holds a list of stage choices, kept separate from the single TargetStageID and
      ''' TargetStageName pair above.
      ''' </summary>
      <DataMember()>
      Public Property TargetStages As TargetStageCollection

      <DataMember()>
      Public Property NewStatusID As Integer?

      <DataMember()>
      Public Property NewStatusIcon As String

      <DataMember()>
      Public Property NewStatusName As String

#End Region

   End Class

   ''' <summary>
   ''' ItemName makes each list entry serialize as a Decision element instead of the default name
   ''' taken from the item type.
   ''' </summary>
   <CollectionDataContract(ItemName:="Decision", [Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessDecisionCollection

      Inherits List(Of ProcessDecisionDTO)

   End Class

   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class TargetStageDTO

#Region " Properties "

      <DataMember()>
      Public Property KeyIcon As String

      <DataMember()>
      Public Property KeyName As String

      <DataMember()>
      Public Property StageID As Integer

      <DataMember()>
      Public Property StageName As String

#End Region

   End Class

   <CollectionDataContract(ItemName:="Stage", [Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class TargetStageCollection

      Inherits List(Of TargetStageDTO)

   End Class

   ''' <summary>
   ''' Pairs the decision to run with the entity it applies to, and ExecuteDecision answers it with
   ''' a ScriptResponse.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ExecuteDecisionRequest

#Region " Properties "

      <DataMember()>
      Public Property EntityID As Integer

      <DataMember()>
      Public Property DecisionID As Integer

#End Region

   End Class

End Namespace
