' Trims and checks rule script metadata and compiles script content, reporting each problem as a
' ServiceException with its own error code. Validate writes the normalized name, category and
' description back into the DTO in that order, so the first failing check stops it with the
' earlier fields already updated. Name uniqueness and compilation are separate calls that Validate
' does not make.
Imports LorroZa.Core.Rules

Imports Sydatra.Logging
Imports Sydatra.Core
Imports Sydatra.Rules
Imports Sydatra.Server.Services
Imports LorroZa.Services.Rules


Namespace Services.Rules

    Friend NotInheritable Class ScriptValidator

#Region " Declarations "


        Private Shared ReadOnly Log As ILog =
           LogManager.GetLogger(Of ScriptValidator)()

#End Region ' Declarations

#Region " Constructors "

#End Region ' Constructors

#Region " Methods "

        Friend Shared Sub Validate(script As RuleScriptDTO)
            script.Name = ValidateName(script.Name)
            script.Category = ValidateCategory(script.Category)
            script.Description = ValidateDescription(script.Description)
        End Sub

#Region " Name "

        Friend Shared Function ValidateCategory(cat As String) As String

            ' A blank category is stored as Nothing rather than rejected, unlike a blank name.
            If String.IsNullOrWhiteSpace(cat) Then
                Return Nothing
            End If
            cat = cat.Trim()
            ' The limit applies after trimming, so " abc " counts as 3 characters and only a 51st
            ' character throws.
            If cat.Length > 50 Then
                Throw New ServiceException(ServiceError.NameTooLong, My.Resources.RULE_CATEGORY_TOO_LONG, 50)
            End If
            If Not RuleScript.IsValidCategory(cat) Then
                Throw New ServiceException(ServiceError.IllegalName, My.Resources.RULE_CATEGORY_INVALID)
            End If
            Return cat

        End Function

        Friend Shared Function ValidateDescription(desc As String) As String

            ' A blank description becomes Nothing; the 1000-character limit is measured on the
            ' trimmed text.
            If String.IsNullOrWhiteSpace(desc) Then
                Return Nothing
            End If
            desc = desc.Trim()
            If desc.Length > 1000 Then
                Throw New ServiceException(ServiceError.ScriptDescriptionTooLong, My.Resources.RULE_DESC_TOO_LONG, 1000)
            End If
            Return desc

        End Function

#End Region ' Name
#Region " Name "

        Friend Shared Function ValidateName(name As String) As String

            ' A name is required, so blank input throws instead of returning Nothing.
            If String.IsNullOrWhiteSpace(name) Then
                Throw New ServiceException(ServiceError.ScriptNameRequired, My.Resources.RULE_NAME_REQUIRED)
            End If
            name = name.Trim()
            If (name.Length > 50) Then
                Throw New ServiceException(ServiceError.ScriptNameTooLong, My.Resources.RULE_NAME_TOO_LONG, 50)
            End If
            If Not RuleScript.IsValidName(name) Then
                Throw New ServiceException(ServiceError.ScriptNameInvalid, My.Resources.RULE_NAME_INVALID)
            End If
            Return name

        End Function

        Friend Shared Sub ValidateNameIsUnique(name As String)

            If RuleScript.Exists(name) Then
                Throw New ServiceException(ServiceError.ScriptNameNotUnique, My.Resources.RULE_NAME_NOT_UNIQUE, name)
            End If

        End Sub

#End Region ' Name

#Region " Content ( Compile ) "

        Friend Shared Function ValidateRules(script As RuleScriptDTO) As RuleSet

            ' Compiles from the DTO's id, name and content, and returns the compiled RuleSet on
            ' success.
            Dim source As New RuleSource(script.Id, script.Name, script.Content)

            Try
                'CONSIDER:  This would be a great place to alert the user if the rule is using the outdated rule
                'which should provide a link to the tool for the user to update the rule. 

                Return EntityRuleEngine.Instance.Compile(source, Nothing)

            Catch ex As RuleException
                If Log.IsDebugEnabled Then
                    Log.Warn(ex.Message, ex)
                End If
                ' Wraps the rule error with code 0 and copies its tags onto the ServiceException;
                ' the warning is logged only when debug logging is on.
                Throw New ServiceException(ex, 0, ex.Message).AddTags(ex.Tags)
            End Try
        End Function

#End Region ' Content ( Compile )

#End Region ' Methods

    End Class

End Namespace
