' Loads, saves and creates expressions for ExpressionUIO targets keyed by Guid, through an
' IExpressionService client created in the constructor. Service failures on save and create are
' added to Errors, while a failed load quietly returns Nothing.
Imports LorroZa.Client
Imports LorroZa.Services.Expressions
Imports LorroZa.Web.UI.FeatureSets

Namespace Tags
Public Class ExpressionArbiter
    Inherits ArbiterIdOfGuid(Of ExpressionDTO, ExpressionUIO)

    Private _expressionService As IExpressionService

    Public Sub New()
        _expressionService = New ExpressionServiceClient
    End Sub

    Protected Overrides Function OnLoad() As ExpressionDTO

        Dim dto As ExpressionDTO = Nothing

        With _expressionService.LoadExpression(ID.Value)
            If Not .HasError Then dto = .Data
        End With

        Return dto

    End Function

    Protected Overrides Sub OnCommit(dto As ExpressionDTO)

        With _expressionService.SaveExpression(dto)
            If .HasError Then Errors.AddError(.Error)
        End With

    End Sub

    ''' <summary>
    ''' On success, the data returned by the service becomes the target's ID.
    ''' </summary>
    Protected Overrides Sub OnCreate(dto As ExpressionDTO)

        With _expressionService.AddExpression(dto)
            If .HasError Then
                Errors.AddError(.Error)
            Else
                InnerTarget.ID = .Data
            End If
        End With

    End Sub

End Class
End Namespace
