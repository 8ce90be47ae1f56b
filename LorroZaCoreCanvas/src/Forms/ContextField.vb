' Abstract form field that carries a ContextID key. Each subclass implements SetContextValue to
' write its own value into a FormContextValues dictionary under that key.
Imports System.Runtime.Serialization

Namespace Forms

<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public MustInherit Class ContextField
   Inherits FormField

#Region "Public Properties"
   <DataMember(Order:=1, EmitDefaultValue:=False)>
   Public Property ContextID As String
      Get
         Return _contextID
      End Get
      Set(ByVal value As String)
         _contextID = value
      End Set
   End Property
   Private _contextID As String
#End Region

   Public MustOverride Sub SetContextValue(ByVal ctx As FormContextValues)

End Class

End Namespace
