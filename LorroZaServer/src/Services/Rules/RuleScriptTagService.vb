Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Services.Rules
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Tags
Imports Sydatra.Services.Tasks


Namespace Services.Rules

  Friend NotInheritable Class RuleScriptTagService
    Inherits ServiceHost(Of LorroZa.Services.Rules.IRuleScriptTagService, RuleScriptTagService)
    Implements LorroZa.Services.Rules.IRuleScriptTagService


#Region "IRuleScriptTagService interface"

    ''' <summary>
    '''   Creates a new tag record.
    ''' </summary>
    ''' <param name="src">The tag data.</param>
    ''' <returns>The ID of the new tag record.</returns>
    <SessionOperation> _
    Friend Function AddTag(ByVal src As LorroZa.Services.Rules.RuleScriptTagDTO) As ServiceResponse(Of Guid?) Implements LorroZa.Services.Rules.IRuleScriptTagService.AddTag
      RuleScriptTagValidator.Validate(src)

      ' Code 1 marks a duplicate name here and in SaveTag.
      If RuleScriptTag.Exists(src.Name) Then
        Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, "Name must be unique.")
      End If

      Dim tag As New RuleScriptTag(src.Name) With {.Description = src.Description, .Color = src.Color}
      tag.Persist()

      ' Without this, ValidateExpression would not see the new tag and would report it as
      ' undefined.
      RuleScriptTagCache.Invalidate()

      Return New ServiceResponse(Of Guid?)(tag.ID)
    End Function

    ''' <summary>
    '''   Deletes tag records.
    ''' </summary>
    ''' <param name="tagIDs">The list of tags to delete.</param>
    ''' <returns>The task that deletes the tags.</returns>
    <ServiceOperation()> _
    Friend Function DeleteTags(ByVal tagIDs As GuidCollection) As ServiceResponse(Of TaskDTO) Implements LorroZa.Services.Rules.IRuleScriptTagService.DeleteTags
      Dim result As TaskDTO = DeleteTagsTask.Run(tagIDs)

      Return New ServiceResponse(Of TaskDTO)(result)
    End Function

    ''' <summary>
    '''   Loads a rule script tag.
    ''' </summary>
    ''' <param name="tagID">The ID of the tag.</param>
    ''' <returns>The rule script tag.</returns>
    <SessionOperation> _
    Friend Function LoadTag(ByVal tagID As System.Guid) As ServiceResponse(Of LorroZa.Services.Rules.RuleScriptTagDTO) Implements LorroZa.Services.Rules.IRuleScriptTagService.LoadTag
      Dim result As LorroZa.Services.Rules.RuleScriptTagDTO = ToRuleScriptTagDTO(LoadScriptTag(tagID))

      Return New ServiceResponse(Of LorroZa.Services.Rules.RuleScriptTagDTO)(result)
    End Function

    ''' <summary>
    '''   Saves the tag.
    ''' </summary>
    ''' <param name="src">The rule script tag.</param>
    <SessionOperation()> _
    Friend Function SaveTag(ByVal src As LorroZa.Services.Rules.RuleScriptTagDTO) As ServiceResponse Implements LorroZa.Services.Rules.IRuleScriptTagService.SaveTag
      RuleScriptTagValidator.Validate(src)

      Dim id As Guid? = src.ID
      ' src.ID must be set, because Value throws on an empty Guid?.
      Dim tag As RuleScriptTag = LoadScriptTag(id.Value)

      Dim invalidate As Boolean

      ' Names are compared ignoring case, so a name that differs only in letter case counts as
      ' unchanged. In that case no rename and no cache invalidation happen.
      If Not String.Equals(src.Name, tag.Name, StringComparison.OrdinalIgnoreCase) Then
        If RuleScriptTag.Exists(src.Name) Then
          Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, "Name must be unique.")
        End If

        ' Rename reads the old name from tag.Name, so it must run before tag.Name is overwritten.
        RuleScriptTag.Rename(tag.Name, src.Name)
        tag.Name = src.Name
        invalidate = True
      End If

      tag.Description = src.Description
      tag.Color = src.Color

      ' The cache is used for tag-name lookups when validating expressions, so only a rename
      ' requires rebuilding it.
      If invalidate Then
        RuleScriptTagCache.Invalidate()
      End If

      Return ServiceResponse.OK
    End Function

    ''' <summary>
    '''   Obtains a list of rule script tags.
    ''' </summary>
    ''' <returns>The list of rule script tags.</returns>
    <SessionOperation> _
    Friend Function GetTags() As ServiceResponse(Of LorroZa.Services.Rules.RuleScriptTagListDTO) Implements LorroZa.Services.Rules.IRuleScriptTagService.GetTags

      Dim result As New LorroZa.Services.Rules.RuleScriptTagListDTO

      For Each tag As RuleScriptTag In RuleScriptTag.List()
        result.Add(SetRGB(ToRuleScriptTagDTO(tag)))
      Next

      Return New ServiceResponse(Of LorroZa.Services.Rules.RuleScriptTagListDTO)(result)
    End Function

    ''' <summary>
    '''   Obtains a list of rule script tags by the scripts that reference them.
    ''' </summary>
    ''' <param name="scriptIDs">The list of script IDs.</param>
    ''' <returns>The list of rule script tags.</returns>
    <SessionOperation()> _
    Friend Function GetScriptTags(ByVal scriptIDs As GuidCollection) As ServiceResponse(Of RuleScriptTagListDTO) Implements IRuleScriptTagService.GetScriptTags
      Dim result As New RuleScriptTagListDTO

      ' The set ignores case, so a tag shared by several scripts is listed once, in the order it
      ' is first met.
      Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

      For Each id As Guid In scriptIDs
        Dim script As RuleScript = LoadScript(id)

        For Each name As String In script.Tags
          If names.Add(name) Then
            Dim tag As RuleScriptTagDTO = ToRuleScriptTagDTO(RuleScriptTag.Load(name))
            result.Add(tag)
          End If
        Next
      Next

      Return New ServiceResponse(Of RuleScriptTagListDTO)(result)
    End Function

    ''' <summary>
    '''   Adds tags to a script.
    ''' </summary>
    ''' <param name="scriptID">The ID of the script.</param>
    ''' <param name="tags">The set of tag names to add.</param>
    <SessionOperation()> _
    Friend Function AddScriptTags(ByVal scriptID As System.Guid, ByVal tags As Sydatra.Services.Collections.StringCollection) As ServiceResponse Implements LorroZa.Services.Rules.IRuleScriptTagService.AddScriptTags
      Dim script As RuleScript = LoadScript(scriptID)

      For Each name As String In New TagSet(tags)
        ' Names with no tag record are dropped without error.
        If RuleScriptTag.Exists(name) Then
          script.Tags.Add(name)
        End If
      Next

      Return ServiceResponse.OK
    End Function

    ''' <summary>
    '''   Removes tags from a script.
    ''' </summary>
    ''' <param name="scriptID">The ID of the script.</param>
    ''' <param name="tags">The set of tag names to remove.</param>
    <SessionOperation()> _
    Friend Function RemoveScriptTags(ByVal scriptID As System.Guid, ByVal tags As Sydatra.Services.Collections.StringCollection) As ServiceResponse Implements LorroZa.Services.Rules.IRuleScriptTagService.RemoveScriptTags
      Dim script As RuleScript = LoadScript(scriptID)

      For Each name As String In tags
        script.Tags.Remove(name)
      Next

      Return ServiceResponse.OK
    End Function

    ''' <summary>
    '''   Starts a task to update the tags assigned to a script.
    ''' </summary>
    '''<param name="req">The request.</param>
    ''' <returns>The task.</returns>
    <ServiceOperation()> _
    Friend Function UpdateScriptTags(ByVal req As UpdateScriptTagsRequest) As ServiceResponse(Of TaskDTO) Implements IRuleScriptTagService.UpdateScriptTags
      Dim result As TaskDTO = UpdateTagsTask.Run(req)

      Return New ServiceResponse(Of TaskDTO)(result)
    End Function

    ''' <summary>
    ''' Checks that an expression compiles, calls no functions and names only existing tags. Each
    ''' failure throws a ServiceException with code 4.
    ''' </summary>
    <SessionOperation()> _
    Friend Function ValidateExpression(ByVal text As String) As ServiceResponse Implements LorroZa.Services.Rules.IRuleScriptTagService.ValidateExpression
      ' A null, empty or whitespace-only expression is accepted as valid.
      If Not String.IsNullOrWhiteSpace(text) Then
        Dim expr As Expression = GetExpression(text)

        ' Function calls are rejected before tag names are checked, so this error takes
        ' precedence.
        If expr.FunctionReferences.Count > 0 Then
          Throw New ServiceException(IRuleScriptTagService.Error.InvalidExpression, "Functions are not allowed.")
        End If

        Dim undefined As TagSet = GetUndefined(expr)

        If undefined.Count > 0 Then
          Dim ex As New ServiceException(IRuleScriptTagService.Error.InvalidExpression, "References undefined tags.")

          ' Sorting the names keeps the message the same whatever order they appear in the
          ' expression.
          Throw ex.AddTag("Tags", String.Join(", ", undefined.OrderBy(Function(n) n)))
        End If
      End If

      Return ServiceResponse.OK
    End Function

#End Region

#Region "Private methods"

    Private Shared Function GetExpression(ByVal text As String) As Expression
      Try
        Return ExpressionEngine.Compile(text, True)
      Catch ex As SyntaxException
        ' Syntax errors are rethrown with code 4, the same code as the other expression checks, so
        ' a caller sees one code for every invalid expression.
        Throw New ServiceException(IRuleScriptTagService.Error.InvalidExpression, ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Returns the tag names the expression refers to that are not in the cached tag set. The
    ''' result is empty when all names exist.
    ''' </summary>
    Private Shared Function GetUndefined(ByVal expr As Expression) As TagSet
      Dim result As New TagSet
      Dim tags As TagSet = RuleScriptTagCache.GetTags()

      For Each name As String In expr.TagReferences
        If Not tags.Contains(name) Then
          result.Add(name)
        End If
      Next

      Return result
    End Function

    ''' <summary>
    '''   Loads a rule script.
    ''' </summary>
    ''' <param name="scriptID">The ID of the script.</param>
    Private Shared Function LoadScript(ByVal scriptID As Guid) As RuleScript
      LoadScript = PersistableBase(Of RuleScript, Guid).Load(scriptID)

      ' A missing script becomes a ServiceException with code 6 rather than a null result.
      If LoadScript Is Nothing Then
        Throw New ServiceException(IRuleScriptTagService.Error.ScriptNotFound, "Script not found.")
      End If
    End Function

    ''' <summary>
    '''   Loads a rule script tag.
    ''' </summary>
    ''' <param name="tagID">The ID of the tag.</param>
    Private Shared Function LoadScriptTag(ByVal tagID As Guid) As RuleScriptTag
      LoadScriptTag = PersistableBase(Of RuleScriptTag, Guid).Load(tagID)

      ' A missing tag becomes a ServiceException with code 5.
      If LoadScriptTag Is Nothing Then
        Throw New ServiceException(IRuleScriptTagService.Error.TagNotFound, "Tag not found.")
      End If
    End Function

    ''' <summary>
    ''' Expects Color as "#RRGGBB" or "#RRGGBBAA". Index 0 is skipped and each following pair is
    ''' read as hex, so "#FF8000" gives R=255, G=128, B=0. A stays 1 unless an alpha pair is
    ''' present. A string shorter than seven characters makes Chars throw.
    ''' </summary>
    Private Shared Function SetRGB(ByVal tag As RuleScriptTagDTO) As RuleScriptTagDTO
      Dim color As String = tag.Color

      tag.RGB = New RGBColorDTO() _
        With {.R = Convert.ToInt32(color.Chars(1) & color.Chars(2), 16), _
              .G = Convert.ToInt32(color.Chars(3) & color.Chars(4), 16), _
              .B = Convert.ToInt32(color.Chars(5) & color.Chars(6), 16), _
              .A = 1.0!}
      ' Only a length of exactly nine adds alpha. Any other length keeps A at 1.0.
      If color.Length = 9 Then
        Dim alpha As Single = Convert.ToInt32(color.Chars(7) & color.Chars(8), 16)
        ' Alpha is scaled from 0–255 to 0–1 and rounded to three places, so "80" (128) becomes
        ' 0.502.
        tag.RGB.A = CSng(Math.Round(alpha / 255.0!, 3))
      End If

      Return tag
    End Function

    Private Shared Function ToRuleScriptTagDTO(ByVal src As RuleScriptTag) As RuleScriptTagDTO
      Return New RuleScriptTagDTO() _
        With {
             .ID = src.ID,
             .Name = src.Name,
             .Description = src.Description,
             .Color = src.Color
        }
    End Function

#End Region

  End Class

End Namespace
