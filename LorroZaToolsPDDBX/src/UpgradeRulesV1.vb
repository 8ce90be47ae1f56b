' Rewrites the text of every rule script with a RulesUpdater that is configured with element and
' attribute renames. The constructor registers all the renames and one default attribute value.
' Execute lists the scripts inside a CoreTransaction, and UpgradeScript rewrites the text of each
' one.
Imports Sydatra.Data
Imports LorroZa.Core.Rules

''' <summary>
''' Updates the scripts in the rules module to include element renames.
''' </summary>

Friend NotInheritable Class UpgradeRulesV1
    Implements IDbxAction

#Region " Constructor "

    ''' <summary>
    ''' The Updater field initializer runs before this constructor body, so the rules can be
    ''' registered here and are in place before Execute uses them.
    ''' </summary>
    Friend Sub New()

        Updater.Rename("assign", "set")
        Updater.Rename("assign-process", "set-process")
        Updater.Rename("include", "execute")
        Updater.Rename("select", "switch")

        Updater.RenameLocal("send-mail", "subj", "subject")

        Updater.RenameAttribute("alert", "msg", "text")
        Updater.RenameAttribute("error", "msg", "text")
        Updater.RenameAttribute("format", "msg", "text")
        Updater.RenameAttribute("log", "msg", "text")
        Updater.RenameAttribute("validation-error", "msg", "text")

        Updater.AddMissingAttribute("for-each-entity", "active", "false")

    End Sub

#End Region

#Region " Private fields "

    Private ReadOnly Updater As New RulesUpdater()

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <param name="dal">The data access layer for the source database.</param>
    ''' <param name="name">The action name.</param>

    Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute

        Using session = New CoreTransaction()

            For Each script In RuleScript.List()

                UpgradeScript(script)

            Next

        End Using

    End Sub

#End Region

#Region " Private methods "

    Private Sub UpgradeScript(script As RuleScript)

        Dim content = script.GetStringContent()

        ' Scripts that are empty or contain only whitespace are left untouched.
        If Not String.IsNullOrWhiteSpace(content) Then

            Try
                content = Updater.Update(content)
                script.SetStringContent(content)

            Catch ex As Exception

                ' When an update fails, only the script name is logged. SetStringContent is not
                ' reached, so that script keeps its old content and the loop moves on to the next
                ' one.
                Main.Log.WarnFormat("Unable to upgrade: {0}", script.Name)

            End Try

        End If

    End Sub

#End Region

End Class
