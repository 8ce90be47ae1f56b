' Serializable reference to a rule script, made of an optional ScriptID, an event name and context
' values. ScriptName and DefaultScriptName are not DataMembers. FormButton.LoadDesign fills them
' for display. Every constructor creates a fresh Context dictionary.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Services.Rules

Namespace Forms

<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public NotInheritable Class FormScript

#Region "Public Properties"
   <DataMember(Order:=1, EmitDefaultValue:=False)>
   Public Property ScriptID As Guid?

   <DataMember(Order:=2, EmitDefaultValue:=False)>
   Public Property EventName As String

   <DataMember(Order:=3)>
   Public Property Context As FormContextValues
      Get
         Return _context
      End Get
      Set(ByVal value As FormContextValues)
         _context = value
      End Set
   End Property
   Private _context As FormContextValues

   Public Property ScriptName As String

   Public Property DefaultScriptName As String
#End Region

   Public Sub New()
      Context = New FormContextValues
   End Sub

   Public Sub New(ByVal scriptID As Guid)
      Context = New FormContextValues
      Me.ScriptID = scriptID
   End Sub

   Public Sub New(ByVal that As FormScript)
      Context = New FormContextValues
      If that.ScriptID IsNot Nothing Then Me.ScriptID = that.ScriptID
      ' In the copy constructor, a source without a ScriptID falls back to RuleEvent.Entity.Edit.
      If Me.ScriptID Is Nothing Then Me.ScriptID = RuleEvent.Entity.Edit
      Me.EventName = that.EventName
      ' Entries are added into the new dictionary, so adding or removing keys later on one script
      ' does not change the other.
      For Each kvp In that.Context
         Me.Context(kvp.Key) = kvp.Value
      Next
   End Sub

   Friend Sub HashProperties(ByVal hash As IncrementalHash)
      ' Only ScriptID is hashed.
      hash.Apply(ScriptID)
   End Sub
End Class

End Namespace
