' Single-line text field. It pushes its value into a context dictionary under ContextID. At
' runtime it sets its default label, may disable itself when the user lacks read permission, and
' replaces tags in Value. ValidateField refuses read-only fields and requires a value when
' IsRequired is set. It also rejects markup. IsReadOnly can change from a canvas variable and is
' therefore hashed as a dynamic property.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports LorroZa.Services.Canvas

Namespace Forms

<ElementName(GetType(ElementNames))>
<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public NotInheritable Class TextField
   Inherits ContextField

#Region "Private Members"
   Private Const DEFAULT_LABEL As String = "Text"
#End Region

#Region "Public Properties"
   <DataMember(Order:=1)>
   Public Property EnforceSecurity As Boolean

   <DataMember(Order:=2)>
   Public Property IsReadOnly As Boolean

   <DataMember(Order:=3)>
   Public Property Value As String
#End Region

#Region "Load/Save"
   Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
      MyBase.LoadActual(ctx)

      ' DefaultLabel is not serialized, so it is reassigned on every load.
      DefaultLabel = DEFAULT_LABEL

      If EnforceSecurity Then
         If Not ctx.HasPermissions(Services.Security.Permissions.Entity.Read) Then
            IsDisabled = True
         End If
      End If

      ' Tag replacement runs after the security check, so a disabled field still gets its value
      ' resolved.
      Value = ctx.ReplaceTags(Value, Me, NameOf(Value))
   End Sub

   Public Overrides Sub LoadDesign()
      MyBase.LoadDesign()

      DefaultLabel = DEFAULT_LABEL
   End Sub

   Public Overrides Function SaveDesign() As Boolean
      Return MyBase.SaveDesign() AndAlso IsValid(
             ContextID,
             Value)
   End Function

   Public Overrides Function ValidateField() As Boolean
      If Not MyBase.ValidateField() Then Return False
      ' A read-only field reports False, so callers treat it as not saved, and the trim and checks
      ' below never run.
      If IsReadOnly Then Return False

      ' The trimmed value is written back, so the stored value loses its surrounding whitespace.
      Value = Value.TrimOrNull()
      If Value Is Nothing Then
         ' An empty value is accepted when the field is not required.
         If IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, GetLabel())
      ElseIf Value.ContainsMarkup() Then
         Throw New ValidationException(My.Resources.MARKUP_NOT_ALLOWED)
      End If
      Return True
   End Function
#End Region

#Region "Context"
   Public Overrides Sub SetContextValue(ByVal ctx As FormContextValues)
      ' A blank or whitespace ContextID writes nothing. A repeated ContextID overwrites the
      ' earlier entry.
      If Not String.IsNullOrWhiteSpace(ContextID) Then
         ctx(ContextID) = Value
      End If
   End Sub
#End Region

#Region "Hashing"
   Protected Overrides Sub HashProperties(ByVal hash As IncrementalHash)
      MyBase.HashProperties(hash)

      hash.Apply(ContextID)
      hash.Apply(EnforceSecurity)
   End Sub

   Protected Overrides Sub HashDynamicProperties(ByVal ihash As IncrementalHash)
      MyBase.HashDynamicProperties(ihash)
      ihash.Apply(IsReadOnly)
   End Sub
#End Region

#Region "Dynamics"
   Protected Overrides Sub UpdateProperty(ByVal [dynamic] As DynamicProperty, ByVal cvar As CanvasVariable)
      MyBase.UpdateProperty([dynamic], cvar)

      ' A Nothing value leaves IsReadOnly unchanged.
      If [dynamic].Matches(NameOf(IsReadOnly)) AndAlso cvar.Value IsNot Nothing Then
         IsReadOnly = CBool(cvar.Value)
      End If
   End Sub
#End Region

End Class

End Namespace
