' Serializable base for process graph nodes, holding ID, icon, name and description. The protected
' constructors copy those four values from either a ProcessNode or a ProcessStatus.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Processes

Namespace Process

<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public MustInherit Class BaseNode

   <DataMember(Order:=1)>
   Public Property ID As Integer

   <DataMember(Order:=2)>
   Public Property Icon As String

   <DataMember(Order:=3)>
   Public Property Name As String

   <DataMember(Order:=4, EmitDefaultValue:=False)>
   Public Property Description As String

   ''' <summary>
   ''' Lets subclasses build an empty node and fill it themselves.
   ''' </summary>
   Protected Sub New()
   End Sub

   Protected Sub New(ByVal src As ProcessNode)
      ID = src.Id
      Icon = src.Icon
      Name = src.Name
      Description = src.Description
   End Sub

   Protected Sub New(ByVal src As ProcessStatus)
      ID = src.Id
      Icon = src.Icon
      Name = src.Name
      Description = src.Description
   End Sub

End Class

End Namespace
