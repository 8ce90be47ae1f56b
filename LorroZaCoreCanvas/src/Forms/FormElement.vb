' Base for form elements, adding an owning FormID, a label and a tooltip. Each of the three
' setters passes its value through TrimOrNull. At runtime, tags in the label and tooltip are
' replaced from the canvas context. SaveDesign fails unless the base check passes and IsValid
' accepts FormID and Label.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports LorroZa.Services.Canvas

Namespace Forms

<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public MustInherit Class FormElement
   Inherits Element

#Region "Public Properties"
   <DataMember(Order:=1, EmitDefaultValue:=False)>
   Public Property FormID As String
      Get
         Return _formID
      End Get
      Set(ByVal value As String)
         _formID = value.TrimOrNull()
      End Set
   End Property
   Private _formID As String

   <DataMember(Order:=2, EmitDefaultValue:=False)>
   Public Property Label As String
      Get
         Return _label
      End Get
      Set(ByVal value As String)
         _label = value.TrimOrNull()
      End Set
   End Property
   Private _label As String

   <DataMember(Order:=3, EmitDefaultValue:=False)>
   Public Property Tooltip As String
      Get
         Return _tooltip
      End Get
      Set(ByVal value As String)
         _tooltip = value.TrimOrNull()
      End Set
   End Property
   Private _tooltip As String

   ''' <summary>
   ''' Not a DataMember, so it is not serialized. Subclasses set it during LoadActual.
   ''' </summary>
   Public Property IsDisabled As Boolean
#End Region

   Public Function InForm(ByVal id As String) As Boolean
      ' Matching ignores case, so "Main" matches "MAIN". Two Nothing IDs also count as equal.
      Return String.Equals(FormID, id, StringComparison.OrdinalIgnoreCase)
   End Function

   Public Overridable Function GetLabel() As String
      Return Label
   End Function

   Protected Overrides Sub HashProperties(ByVal hash As IncrementalHash)
      MyBase.HashProperties(hash)
      ' Only FormID is added here. Label and tooltip stay out of the hash.
      hash.Apply(FormID)
   End Sub

#Region "Load/Save"
   Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
      MyBase.LoadActual(ctx)

      Label = ctx.ReplaceTags(Label, Me, NameOf(Label))
      Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))
   End Sub

   Public Overrides Function SaveDesign() As Boolean
      ' AndAlso skips IsValid when the base save already failed.
      Return MyBase.SaveDesign() AndAlso IsValid(
             FormID,
             Label)
   End Function
#End Region

End Class

End Namespace
