Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports LorroZa.Web.UI.FeatureSets.Mvc

Public Class TargetController
    Inherits HubAreaController

    ''' <summary>
    ''' Every action here is a POST that skips the license check and relies on the ProcessFeatureSet
    ''' filter having processed the request first. The bound parameter is not read; the editor is
    ''' built from the context that GetProcessedContext returns for this controller.
    ''' </summary>
    <IgnoreLicenseCheck,
     HttpPost,
     ProcessFeatureSet(validate:=False)>
    Function Edit(arbiter As IArbiter) As ActionResult
        Dim context = ProcessFeatureSet.GetProcessedContext(Me)
        Dim editor As New TargetEditor(context)
        Return JsonNetResult.GetResult(editor)
    End Function

    <IgnoreLicenseCheck,
     HttpPost,
     ProcessFeatureSet(validate:=True)>
    Function EditWithValidation(arbiter As IArbiter) As ActionResult
        Dim context = ProcessFeatureSet.GetProcessedContext(Me)
        Dim editor As New TargetEditor(context)
        Return JsonNetResult.GetResult(editor)
    End Function

    <IgnoreLicenseCheck,
     HttpPost,
     ProcessFeatureSet(action:=FeatureSetEngineAction.Refresh, validate:=True)>
    Function Refresh(context As TargetContext) As ActionResult
Dim args = ProcessFeatureSet.GetProcessedContext(Me)
Dim editor As New TargetEditor(args)
Return JsonNetResult.GetResult(editor)
End Function

<IgnoreLicenseCheck,
HttpPost,
ProcessFeatureSet(action:=FeatureSetEngineAction.Refresh, validate:=False)>
Function RefreshNoValidation(context As TargetContext) As ActionResult
Dim args = ProcessFeatureSet.GetProcessedContext(Me)
Dim editor As New TargetEditor(args)
Return JsonNetResult.GetResult(editor)
End Function

<IgnoreLicenseCheck,
    HttpPost,
    ProcessFeatureSet(action:=FeatureSetEngineAction.Save, validate:=True)>
    Function Save(context As TargetContext) As ActionResult
        Dim result = New TargetResult(ProcessFeatureSet.GetProcessedContext(Me))
        Return JsonNetResult.GetResult(result)
    End Function

End Class
