' Defines a form button that runs a rule script. LoadDesign makes sure a FormScript exists and
' gives it the default script's name. It also looks up the script's name when a ScriptID is set.
' LoadActual can disable the button at runtime when the user lacks entity read permission. The
' default script name is loaded once and shared by every button.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Core.Rules
Imports LorroZa.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Rules

Namespace Forms

<AllowedTypes(CanvasType.None)>
<ElementName(GetType(ElementNames))>
<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public NotInheritable Class FormButton
   Inherits FormElement

#Region "Private Members"
   ''' <summary>
   ''' Caches the name of the default entity-edit script for all instances. Nothing means it is not
   ''' loaded yet, or the lookup found no script.
   ''' </summary>
   Private Shared DefaultScriptName As String
   ''' <summary>
   ''' Guards the lazy fill of DefaultScriptName so that concurrent loads do not both query the
   ''' script.
   ''' </summary>
   Private Shared ReadOnly [Lock] As New Object()
   Private _EnforceSecurity As Boolean
#End Region

#Region "Public Properties"
   <DataMember(Order:=1)>
   Public Property EnforceSecurity() As Boolean
      Get
         Return _EnforceSecurity
      End Get
      Set(ByVal value As Boolean)
         _EnforceSecurity = value
      End Set
   End Property

   <DataMember(Order:=2)>
   Public Property Script As FormScript
#End Region

   Public Sub New()
      Script = New FormScript()
   End Sub

   Protected Overrides Sub HashProperties(ByVal hash As IncrementalHash)
      MyBase.HashProperties(hash)
      hash.Apply(EnforceSecurity)
      ' Only ScriptID from the script goes into the hash, so changes to the event name or context
      ' values leave the hash unchanged.
      Script.HashProperties(hash)
   End Sub

#Region "Load/Save"
   Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
      MyBase.LoadActual(ctx)

      ' The check runs only when EnforceSecurity is on. Without Entity.Read the button stays
      ' visible but gets disabled.
      If EnforceSecurity Then
         If Not ctx.HasPermissions(Services.Security.Permissions.Entity.Read) Then
            IsDisabled = True
         End If
      End If
   End Sub

   Public Overrides Sub LoadDesign()
      MyBase.LoadDesign()

      ' DataContract deserialization does not run the constructor, so Script can be Nothing when
      ' the stored data lacked it.
      If Script Is Nothing Then Script = New FormScript
      Script.DefaultScriptName = GetDefaultScriptName()

      If Script.ScriptID IsNot Nothing Then
         Dim rscr = RuleScript.Load(Script.ScriptID.Value)

         If rscr Is Nothing Then
            ' Returning here leaves ScriptName unset. The error recorded by AddError reports the
            ' missing script.
            AddError(Services.Canvas.Forms.FormButtonDTO.Error.ScriptID, "Rule Script not found.")
            Return
         End If

         Script.ScriptName = rscr.Name
      End If
   End Sub
#End Region

#Region "Default Script"
   Private Shared Function GetDefaultScriptName() As String
      SyncLock [Lock]
         ' A failed lookup leaves this Nothing, so the next call tries again.
         If DefaultScriptName Is Nothing Then
            DefaultScriptName = RuleScript.Load(RuleEvent.Entity.Edit)?.Name
         End If

         Return DefaultScriptName
      End SyncLock
   End Function
#End Region

End Class

End Namespace
