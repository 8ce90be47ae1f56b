' Builds the path of a file inside the rules work directory from a file name given either as a
' sub-term or as a fixed name. GetFilePath is Friend Shared, so it can be called without an
' instance using any name and sub-term.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Settings

Namespace Terms
    Friend NotInheritable Class WorkFilePath
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            If node.SubTerms.Count > 0 Then
                NameTerm = node.SubTerms(0)
            Else
                Name = node.GetName
            End If
        End Sub

        Public Overrides Function GetString(ctx As Context) As String
            Try
                Return GetFilePath(ctx, Node, Name, NameTerm)

            Catch ex As RuleException
                ' Rule errors pass through unchanged; any other failure is wrapped with this node
                ' and keyword.
                Throw

            Catch ex As Exception
                Throw New RuleException(Node, ex, My.Resources.ERR_FAILED_TO_EVAL_TERM, Keyword)
            End Try
        End Function

        Friend Shared Function GetFilePath(
            ctx As Context,
            node As TreeNode,
            name As String,
            nameTerm As Term
        ) As String

            If nameTerm IsNot Nothing Then
                name = nameTerm.GetString(ctx)

                ' A sub-term that yields a blank name fails the rule, while a fixed name is used
                ' as given.
                If String.IsNullOrWhiteSpace(name) Then
                    Throw New RuleException(node, "File name sub-term must have a value.")
                End If
            End If

            Dim dir = GetWorkDirectory(node)

            ' GetFileName keeps only the last path segment, so name "sub\data.csv" with work
            ' directory "C:\work" gives "C:\work\data.csv".
            Return System.IO.Path.Combine(dir, System.IO.Path.GetFileName(name))
        End Function

        Private Shared Function GetWorkDirectory(node As TreeNode) As String
            ' The "Rules" work directory setting is read on every call, and an empty setting fails
            ' the rule.
            Dim dir = SystemSetting.GetWorkDirectory("Rules")

            If String.IsNullOrWhiteSpace(dir) Then
                Throw New RuleException(node, "Application Work Directory is not set.")
            End If

            Return dir
        End Function

        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Public Sub New()
                MyBase.New(
                "file-path",
                minSubTerms:=0, maxSubTerms:=1)

                MyBase.RegisterStringTerm("name")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New WorkFilePath(node)
            End Function
        End Class

    End Class
End Namespace
