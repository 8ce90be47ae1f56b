Imports LorroZa.Core.Security

Namespace Expressions

#Region "bif-IsMember"

    ''' <summary>
    ''' IsMember is true when the context's group IDs include the ID of the group named by the
    ''' parameter.
    ''' </summary>
    Friend NotInheritable Class IsMember
        Inherits FunctionNode

        Friend Sub New(keyword As String, parameter As String, validate As Boolean)
            MyBase.New(keyword, parameter)
            ' With validate set, the group must exist when the expression is built.
            If validate AndAlso Group.LoadByName(parameter) Is Nothing Then
                ' Throwing here stops the expression from being built at all, whereas a group
                ' missing at evaluation time just yields False.
                Throw New SyntaxException("IsMember: Group not found: {0}", New Object() {parameter})
            End If
        End Sub

        Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean
            ' The group is looked up on every evaluation, and a missing group yields False instead
            ' of an error.
            Dim grp = Group.LoadByName(Me.Parameter)
            If grp Is Nothing Then Return False
            Return ctx.GroupIDs.Contains(grp.Id)
        End Function

        ''' <summary>
        ''' The factory is registered under "ismember" and passes the validate flag on to the
        ''' constructor, so the caller decides whether the group is checked at build time.
        ''' </summary>
        Friend NotInheritable Class Factory
            Inherits FunctionFactory
            Friend Sub New()
                MyBase.New("ismember")
            End Sub
            Friend Overrides Function Create(keyword As String, parameter As String, validate As Boolean) As FunctionNode
                Return New IsMember(keyword, parameter, validate)
            End Function
        End Class

    End Class

#End Region

#Region "bif-IsAdmin"

    ''' <summary>
    ''' IsAdmin checks the context against two administrator group IDs, which are fetched again on
    ''' each evaluation.
    ''' </summary>
    Friend NotInheritable Class IsAdmin
        Inherits FunctionNode

        Friend Sub New(keyword As String, parameter As String)
            MyBase.New(keyword, parameter)
        End Sub

        Friend Overrides Function Evaluate(ctx As ExpressionContext) As Boolean
            ' Membership in either administrators group counts. The parameter is ignored.
            Return ctx.GroupIDs.Contains(Group.GetAdministratorsID()) OrElse ctx.GroupIDs.Contains(Group.GetSystemAdministratorsID())
        End Function

        Friend NotInheritable Class Factory
            Inherits FunctionFactory
            Friend Sub New()
                MyBase.New("isadmin")
            End Sub
            ''' <summary>
            ''' Validate is dropped here because IsAdmin has no group name to check.
            ''' </summary>
            Friend Overrides Function Create(keyword As String, parameter As String, validate As Boolean) As FunctionNode
                Return New IsAdmin(keyword, parameter)
            End Function
        End Class

    End Class

#End Region

End Namespace
