Imports Sydatra.Core.Security
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Processes

''' <summary>
''' A named expression that folders and process decisions take as their condition, as the expression service
''' deletes it: found in use, its references cleared, then deleted.
''' </summary>
Public Class ExpressionReferenceTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AnExpressionInUseIsFoundAndReleasedBeforeItsDelete()
        Using CurrentUser.AsSystem()
            Dim expID As Guid
            Using New DataSession
                ' Flush writes the expression's row before the raw inserts below refer to its Id.
                Dim ex As New NamedExpression("Open Orders", Nothing, "open AND order")
                ex.Persist()
                CurrentSession.Flush()
                expID = ex.Id
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Explorer_Folder] ([Name], [ExpressionID]) VALUES ('Open', :exp)").SetGuid("exp", expID).ExecuteUpdate()
                ' The folder and the decision refer to the expression only by its id, inserted
                ' directly without going through their classes.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Process_Decision] ([NodeID], [ExpressionID]) VALUES (7001, :exp)").SetGuid("exp", expID).ExecuteUpdate()
            End Using

            Using New DataSession
                ' Both kinds of reference are found, cleared, and then the expression is deleted,
                ' all in one session.
                Assert.True(ExplorerFolder.IsExpressionReferenced(expID))
                Assert.True(ProcessDecision.IsExpressionReferenced(expID))
                ExplorerFolder.ClearExpressionReferences(expID)
                ProcessDecision.ClearExpressionReferences(expID)
                NamedExpression.Load(expID).Delete()
            End Using
            Using New DataSession
                ' After clearing, neither table refers to the id any more.
                Assert.False(ExplorerFolder.IsExpressionReferenced(expID))
                Assert.False(ProcessDecision.IsExpressionReferenced(expID))
                ' Loading the deleted id gives Nothing.
                Assert.Null(NamedExpression.Load(expID))
            End Using
        End Using
    End Sub

End Class
