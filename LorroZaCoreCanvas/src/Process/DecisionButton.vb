' Button that runs a named process decision on the current entity. Both load paths resolve the
' decision by name through LoadDecision. A blank or unknown name records an error. When the
' decision is found, its name becomes the default label. At runtime the button also stores the
' decision ID and works out whether the decision may be executed now. Any failed check leaves it
' disabled.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Canvas.ElementNames
Imports LorroZa.Core.Processes
Imports LorroZa.Services.Canvas

Namespace Process

<AllowedTypes(CanvasType.None)>
<ElementName(GetType(ElementNames))>
<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public NotInheritable Class DecisionButton
   Inherits Element

#Region "Private Members"
   Private Const DEFAULT_LABEL As String = "Execute Decision"
#End Region

#Region "Public Properties"
   <DataMember(Order:=1)>
   Public Property Decision As String

   <DataMember(Order:=2)>
   Public Property Label As String

   <DataMember(Order:=3, EmitDefaultValue:=False)>
   Public Property Tooltip As String

   ''' <summary>
   ''' Enabled, DefaultLabel and DecisionID are not serialized. They are recomputed on each load.
   ''' </summary>
   Public Property Enabled As Boolean

   Public Property DefaultLabel As String

   Public Property DecisionID As Integer?
#End Region

#Region "LoadActual"
   Public Overrides Sub LoadActual(ctx As ICanvasContext)
      MyBase.LoadActual(ctx)

      ' The reset means a missing decision or any failed check below leaves the button disabled.
      Me.Enabled = False
      Me.DefaultLabel = DEFAULT_LABEL

      Me.Label = ctx.ReplaceTags(Me.Label, Me, NameOf(Me.Label))
      Me.Tooltip = ctx.ReplaceTags(Me.Tooltip, Me, NameOf(Me.Tooltip))

      Dim d = LoadDecision()
      If d IsNot Nothing Then
         Me.DecisionID = d.Id
         Me.DefaultLabel = d.Name
         Me.Enabled = Me.IsEnabled(ctx, d)
      End If
   End Sub

   Private Function IsEnabled(ctx As ICanvasContext, dec As ProcessDecision) As Boolean
      ' The checks run in order: the entity exists, the entity has a process, and the decision
      ' belongs to the current stage. The checks after that reject on a failed expression or on a
      ' hidden decision for a non-admin user.
      Dim ent = ctx.GetEntity()
      If ent Is Nothing Then Return False

      Dim eproc = ent.Process
      If eproc Is Nothing Then Return False

      ' Decisions of other stages are never enabled, even if their expression would hold.
      If Not eproc.Stage.Children.ContainsID(dec.Id) Then Return False

      ' When an expression exists, it must hold; IsHidden is checked either way.
      If dec.Expression IsNot Nothing AndAlso Not dec.Expression.Evaluate(New Expressions.ExpressionContext(ent)) Then Return False

      If (dec.IsHidden AndAlso Not ctx.GetCurrentUser().IsAdmin()) Then Return False

      Return True
   End Function

   Public Overrides Sub LoadDesign()
      MyBase.LoadDesign()

      Me.DefaultLabel = DEFAULT_LABEL
      Dim d = LoadDecision()
      If d IsNot Nothing Then Me.DefaultLabel = d.Name
   End Sub

   Private Function LoadDecision() As ProcessDecision
      If String.IsNullOrWhiteSpace(Me.Decision) Then
         MyBase.AddError(Services.Canvas.Process.DecisionButtonDTO.Error.Decision, "Process Decision is required.")

         Return Nothing
      End If

      Dim d = ProcessDecision.Load(Me.Decision)
      ' A failed lookup records the error and returns Nothing, so callers keep the fallback label.
      If d Is Nothing Then MyBase.AddError(Services.Canvas.Process.DecisionButtonDTO.Error.Decision, "Process Decision not found.")

      Return d
   End Function
#End Region

#Region "SaveDesign"
   Public Overrides Function SaveDesign() As Boolean
      ' Validity depends on both Decision and Label, after the base check passes.
      Return MyBase.SaveDesign AndAlso IsValid(
             Me.Decision,
             Me.Label)
   End Function
#End Region

End Class

End Namespace
