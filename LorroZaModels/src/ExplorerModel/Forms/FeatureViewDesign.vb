Imports LorroZa.Core.Queries
Imports LorroZa.Models.Views
Imports LorroZa.Core.Explorer

Namespace ExplorerModel.Forms

  Public Class FeatureViewDesign
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    Public Property ViewId As Integer

    Public Property ViewStateId As String

    Public Property UseBuiltInSupported As Boolean

    Public Property UseBuiltIn As Boolean

    Public Overrides Sub Populate()
      Dim frm As IViewForm = Nothing
      Dim stateId As Views.ViewStateId = Nothing

      frm = CType(Target.Form, IViewForm)
      Me.ViewId = frm.View.Id

      ' Save builds the same ViewStateId(ViewId, True), so the state reverted here is the one
      ' committed there.
      stateId = New Views.ViewStateId(Me.ViewId, True)
      Me.ViewStateId = stateId.GetId()

      'ensure the latest state is current so we view the latest settings in the form
      frm.View.GetState(stateId).Revert()

      ' Only forms implementing IViewFormBuiltInOptional carry the flag; for other forms
      ' UseBuiltIn stays False.
      Me.UseBuiltInSupported = Target IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.IViewFormBuiltInOptional
      If Me.UseBuiltInSupported Then Me.UseBuiltIn = CType(frm, Core.Explorer.IViewFormBuiltInOptional).UseBuiltInView
    End Sub

    ''' <summary>
    ''' The view is loaded from the posted ViewId, not from Target.Form, so ViewId must survive the
    ''' round trip to the client.
    ''' </summary>
    Public Overrides Sub Save()
      Dim vs As Views.ViewStateId = Nothing

      'get the view instance
      Dim v = Core.Queries.View.Load(Me.ViewId)

      'create a state id instance
      vs = New Views.ViewStateId(Me.ViewId, True)
      'use the state id to commit the view legacy state
      v.GetState(vs).Commit()

      'commit the use built in flag if BuiltInView feature is available
      If Me.UseBuiltInSupported Then CType(Target.Form, Core.Explorer.IViewFormBuiltInOptional).UseBuiltInView = Me.UseBuiltIn
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is IViewForm
    End Function

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object) From {
        {"viewId", Me.ViewId},
        {"viewStateId", Me.ViewStateId},
        {"useBuiltInSupported", Me.UseBuiltInSupported}
      }
    End Function

  End Class

End Namespace
