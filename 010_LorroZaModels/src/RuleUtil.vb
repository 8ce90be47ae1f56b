Imports LorroZa.Services.Rules
Imports LorroZa.Web
Imports Sydatra.Services

Public Class RuleUtil
    Public Shared Sub Execute(req As ExecuteRequest)
        With New RuleServiceClient().ExecuteRules(req)
            If .HasError Then RuleViolationManager.Throw(.Error)
            ' When Errors is Nothing the comparison is not True, so nothing is thrown. Errors
            ' are joined into one message.
            If .Data.Errors?.Count > 0 Then RuleViolationManager.Throw(String.Join("<br/><br/>", .Data.Errors))
        End With
    End Sub
End Class
