Imports LorroZa.Services.Rules
Imports LorroZa.Web
Imports Sydatra.Services

Public Class RuleUtil
    Public Shared Sub Execute(req As ExecuteRequest)
        With New RuleServiceClient().ExecuteRules(req)
            If .HasError Then RuleViolationManager.Throw(.Error)
            ' When ScriptErrors is Nothing the comparison is not True, so nothing is thrown. Errors
            ' are joined into one message.
            If .Data.ScriptErrors?.Count > 0 Then RuleViolationManager.Throw(String.Join("<br/><br/>", .Data.ScriptErrors))
        End With
    End Sub
End Class
