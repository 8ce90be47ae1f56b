' Abstract base for input fields. It adds a required flag, a default label used when Label is
' blank, and validation hooks. SaveField delegates to ValidateField. IsRequired is hashed as a
' dynamic property and can be set at runtime from a canvas variable.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Services.Canvas

Namespace Forms

<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public MustInherit Class FormField
   Inherits FormElement

#Region "Public Properties"
   <DataMember(Order:=1)>
   Public Property IsRequired As Boolean

   ''' <summary>
   ''' Not serialized. Subclasses assign it on each load.
   ''' </summary>
   Public Overridable Property DefaultLabel As String

   ''' <summary>
   ''' The getter always returns True and the setter discards its value.
   ''' </summary>
   Public Overridable Property InBatch As Boolean
      Get
         Return True
      End Get
      Set(value As Boolean)
      End Set
   End Property
#End Region

   Public Overrides Function GetLabel() As String
      ' A whitespace-only label also falls back to DefaultLabel.
      If Not String.IsNullOrWhiteSpace(Label) Then Return Label
      Return DefaultLabel
   End Function

#Region "Load/Save"
   Public Overridable Function SaveField(ByVal ctx As ICanvasContext) As Boolean
      Return ValidateField()
   End Function

   Public Overridable Function ValidateField() As Boolean
      Return True
   End Function
#End Region

#Region "Hashing"
   Protected Overrides Sub HashDynamicProperties(ByVal ihash As IncrementalHash)
      MyBase.HashDynamicProperties(ihash)
      ihash.Apply(IsRequired)
   End Sub
#End Region

#Region "Dynamics"
   Protected Overrides Sub UpdateProperty(ByVal [dynamic] As DynamicProperty, ByVal cvar As CanvasVariable)
      MyBase.UpdateProperty([dynamic], cvar)

      ' A variable with a Nothing value leaves IsRequired as it was.
      If [dynamic].Matches(NameOf(IsRequired)) AndAlso cvar.Value IsNot Nothing Then
         IsRequired = CBool(cvar.Value)
      End If
   End Sub
#End Region

End Class

End Namespace
