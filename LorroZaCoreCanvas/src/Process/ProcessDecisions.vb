' Runtime-only element listing the current entity's process position and the decisions shown to
' the user. LoadActual builds key, stage and status nodes from the entity's process. It then walks
' every key, stage and decision to fill Decisions. Nothing is filled when there is no entity or no
' process.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas

Namespace Process

<ElementName(GetType(ElementNames))>
<AllowedTypes(CanvasType.None)>
<DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
Public NotInheritable Class ProcessDecisions
   Inherits Element

#Region "Public Properties"
   Public Property CurrentKey As KeyNode

   Public Property CurrentStage As StageNode

   Public Property CurrentStatus As StatusNode

   Public Property Decisions As DecisionNodeList

   ''' <summary>
   ''' Returns False, so the element cannot be created.
   ''' </summary>
   Public Overrides ReadOnly Property IsCreatable As Boolean
      Get
         Return False
      End Get
   End Property
#End Region

   Public Overrides Sub LoadActual(ctx As ICanvasContext)
      MyBase.LoadActual(ctx)

      Dim ent = ctx.GetEntity()
      ' An early return leaves every node and Decisions as Nothing rather than empty.
      If ent Is Nothing Then Return

      Dim ep = ent.Process
      If ep Is Nothing Then Return

      CurrentKey = New KeyNode(ep.Key, True)
      CurrentStage = New StageNode(ep.Stage, True)
      CurrentStatus = New StatusNode(ep.Status)

      InitDecisions(ctx, ent, ep)
   End Sub

   Private Sub InitDecisions(ctx As ICanvasContext, ent As EntityBase, ep As EntityProcess)
      ' Both values are created lazily and reused, so the admin lookup and the expression context
      ' are built at most once per load.
      Dim showHidden As Boolean? = Nothing
      Dim ectx As Expressions.ExpressionContext = Nothing
      Decisions = New DecisionNodeList()

      ' The loop walks the whole process, not just the current stage, so decisions of every stage
      ' are listed.
      For Each k In ep.Process.ListKeys()
         For Each s In k.ListStages()
            For Each d In s.ListDecisions()
               ' Expressions are evaluated only for current-stage decisions. Every decision then
               ' goes through the hidden check.
               If d.Expression IsNot Nothing AndAlso s.Id = ep.Stage.Id Then
                  If ectx Is Nothing Then ectx = New Expressions.ExpressionContext(ent)
                  If Not d.Expression.Evaluate(ectx) Then Continue For
               End If
               If d.IsHidden Then
                  If showHidden Is Nothing Then
                     showHidden = ctx.GetCurrentUser().IsAdmin()
                  End If
                  ' Hidden decisions are skipped for non-admin users. For an admin, showHidden is
                  ' True and the decision is kept.
                  If Not showHidden Then Continue For
               End If

               Dim nd = New DecisionNode(d)
               Decisions.Add(nd)
            Next
         Next
      Next
   End Sub

End Class

End Namespace
