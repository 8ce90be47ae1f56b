' Gets the entity template ID from the query service for ClientEnvironment.EntityTemplateId. Bind
' returns response.Data as it is, and ShouldAttemptBind asks for a bind only while the value is 0,
' the Integer default.
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Queries

Namespace Environment

    Public Class EntityTemplateIdBinder : Inherits BoundProperty(Of Integer, EntityTemplateIdBinder)


        Protected Overrides Function Bind() As Integer
            Dim serviceClient As IQueryService = New QueryServiceClient()
            Dim response = serviceClient.GetEntityTemplateID()
            Return response.Data
        End Function

        Protected Overrides Function ShouldAttemptBind(value As Integer) As Boolean
            Return value = 0
        End Function


    End Class

End Namespace
