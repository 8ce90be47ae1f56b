Option Strict On
Option Explicit On

Imports LorroZa.Models
Imports Sydatra.Client.Web.Serialization

Public Class ViewViewerController
    Inherits ManageAreaController

    ''' <summary>
    ''' Loads the view to be displayed.
    ''' </summary>
    ''' <param name="id">The custom id of the view to load.</param>
    ''' <returns>The view info for loading the view.</returns>
    <System.Web.Mvc.HttpGet()> _
    Function Index(ByVal id As String, _
                   ByVal editor As Boolean) As System.Web.Mvc.ActionResult
        Dim result As System.Web.Mvc.ActionResult = Nothing
        Dim viewInfo As QueryUtility.ViewInfo = QueryUtility.GetViewInfo(id, editor)

        If Not viewInfo Is Nothing Then
            result = JsonNetResult.GetResult(viewInfo)
        Else
            RuleViolationManager.Throw( _
                String.Format("Cannot find view with custom id of ""{0}"".", id))
        End If

        Return result
    End Function

End Class
