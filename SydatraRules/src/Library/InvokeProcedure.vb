' Calls a procedure from within a rule. The procedure id is either a literal fixed at construction
' or an id term evaluated on each run. Execute resolves it through GetProcedureID, skips blank
' ids, and hands the node and the id to the context's procedure table. Arguments are declared as
' arg terms under the node.
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Execute a procedure (subroutine).
    Friend NotInheritable Class InvokeProcedure
        Inherits ActionBase

        ''' <summary>
        ''' ID holds the literal id and is filled only when no id term exists. GetProcedureID reads
        ''' IDTerm first whenever it is present.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' Store the procedure.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID
            End If
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim procedureID As String = GetProcedureID(ctx)
            ' A blank or missing id skips the call and continues, so no lookup is attempted.
            If String.IsNullOrWhiteSpace(procedureID) Then Return Control.Continue
            ' The procedure's control result goes through ConsumeBreak, the same treatment While
            ' and Switch give to their blocks' results.
            Return ConsumeBreak(ctx.Procedures.Execute(Node, procedureID))
        End Function

        Private Function GetProcedureID(ByVal ctx As Context) As String
            If IDTerm Is Nothing Then
                Return ID
            End If
            Return IDTerm.GetString(ctx)
        End Function

        ' Action factory.
        ' <proc id="procedure_id">
        '     <arg name="agrument_name" ..="argument_value..." />
        ' </proc>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("proc", 0, Int32.MaxValue, 0, 0)
                RegisterStringTerm("id")
                RegisterLocalTerm("arg", ArgTerm.Factory.Instance)
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New InvokeProcedure(node)
            End Function

        End Class

    End Class

End Namespace
