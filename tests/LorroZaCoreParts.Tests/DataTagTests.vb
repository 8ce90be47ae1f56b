Imports LorroZa.Core.DataTags
Imports Sydatra.Data

''' <summary>
''' Data tags in a text, each resolved by the handler that its first key names.
''' </summary>
Public Class DataTagTests

    Public Sub New()
        ' Factory.Init builds the session factory only when none exists yet, so every test
        ' constructor can call it.
        Factory.Init()
    End Sub

    Private Shared Function NewSession() As DataTagSession
        Dim session As New DataTagSession()
        Dim vars As New LocalVariables()
        ' The value holds angle brackets so that the html encoding option shows a visible change.
        vars.SetValue("greeting", "Hello <you>")
        session.PushVariables(vars)
        Return session
    End Function

    <Fact>
    Public Sub ATagIsReplacedByTheValueItsHandlerFinds()
        Using New CoreSession()
            Dim session = NewSession()

            ' The tag's first key, var, selects the variable handler, and the rest of the path
            ' names the variable.
            Assert.Equal("Hello <you>, world", session.ReplaceTags("[[var/greeting]], world"))
            Assert.Equal("Hello &lt;you&gt;", session.ReplaceTags("[[var/greeting?enc=html]]"))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedTagLeavesItsErrorUnlessTheTagIgnoresThatCode()
        Using New CoreSession()
            Dim session = NewSession()
            Dim errors As New List(Of String)

            ' Each failed tag is replaced in place by its error code and message, and each message
            ' is also added to errors: code 6 for the missing variable, code 1 for the unknown
            ' key.
            Dim text = session.ReplaceTags("a [[var/missing]] b [[nothing/here]]", errors:=errors)

            Assert.Equal("a [ERROR 6: Variable 'missing' not found.] b [ERROR 1: Unrecognized key: 'nothing']", text)
            Assert.Equal(2, errors.Count)

            errors.Clear()
            ' ie=6 ignores error code 6, so the text after # replaces the tag and no error is
            ' recorded.
            Assert.Equal("none", session.ReplaceTags("[[var/missing?ie=6#none]]", errors:=errors))
            Assert.Empty(errors)
        End Using
    End Sub

    <Fact>
    Public Sub AUserTitleTagGivesTheJobTitle()
        Using New CoreSession()
            Dim session = NewSession()
            ' Registering the test handler makes the staff key resolve in this session, alongside
            ' var, which needs no registration.
            session.Register(DataTagHandler(Of StaffHandler).Instance)

            Assert.Equal("Engineer, Research", session.ReplaceTags("[[staff/title]], [[staff/dept]]"))
        End Using
    End Sub

    ''' <summary>Resolves "staff" to one user that is never stored.</summary>
    Public NotInheritable Class StaffHandler
        Inherits DataTagHandler(Of StaffHandler)

        Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
            Get
                Return New String() {"staff"}
            End Get
        End Property

        Public Overrides Function GetData(path As DataTagPath) As Object
            ' GetUserData resolves title and dept from a User that is never persisted, so no
            ' database row is needed.
            Return GetUserData(path, New LorroZa.Core.Security.User("jdoe") With {.Title = "Engineer", .Department = "Research"})
        End Function
    End Class

End Class
