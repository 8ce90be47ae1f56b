' Exposes rule-script operations to clients: creating, loading, saving, formatting and auditing
' scripts, looking up references between scripts, and running rule sets against an entity.
' Deleting, packing, unpacking and background or batch execution are passed to task runners, and
' those operations return the resulting TaskDTO. Lookups by id go through LoadRuleScript, which
' turns a missing script into a ScriptNotFound service error. SaveScript clears RuleSetCache,
' validates and formats the new content, checks for concurrent edits, and rewrites other scripts'
' references on a rename. After disposing its transaction, it clears reference-cache entries for
' the script. ExecuteRules takes a RuleSet from the cache and runs it on an EntityContext, then
' either rolls back or flushes the context and returns prompts, alerts and entity changes.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Xml.XPath

Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports Sydatra.Tasks
Imports LorroZa
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules


Namespace Services.Rules

    ''' <summary>
    ''' Implements IRuleService on top of ServiceHost; each public operation wraps its outcome in a
    ''' ServiceResponse and reports failures by throwing ServiceException.
    ''' </summary>
    Friend NotInheritable Class RuleService
        Inherits ServiceHost(Of IRuleService, RuleService)
        Implements IRuleService

#Region " Base Class Implementation "

        Protected Overrides Sub InitService()
            ' Initializes the shared EntityRuleEngine instance as this host's service
            ' initialization step.
            EntityRuleEngine.Instance.Init()
        End Sub

#End Region

#Region " IRuleService Implementation "

        ''' <summary>
        ''' Field validation runs before the uniqueness check, and either may throw before any
        ''' script object is created. The new script's Id is returned as a nullable Guid.
        ''' </summary>
        <SessionOperation()> _
        Friend Function AddScript(ByVal src As RuleScriptDTO) As ServiceResponse(Of Guid?) Implements IRuleService.AddScript

            'validate fields
            ScriptValidator.Validate(src)

            'validate name is unique
            ScriptValidator.ValidateNameIsUnique(src.Name)

            Dim dst As New RuleScript(src.Name) With {.Category = src.Category}
            dst.Description = src.Description

            ' The default content is imported before Persist so that it is included in the stored
            ' script; Id is read only after persisting.
            dst.ImportDefaultScript()
            dst.Persist()

            Return New ServiceResponse(Of Guid?)(dst.Id)

        End Function


        ''' <summary>
        ''' Deletion does not run inline: DeleteTask.Run takes the request and returns a TaskDTO,
        ''' which is passed straight back to the caller.
        ''' </summary>
        <ServiceOperation()> _
        Friend Function DeleteScripts(ByVal req As DeleteRulesRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.DeleteScripts

            Dim task As TaskDTO = DeleteTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)

        End Function


        <SessionOperation()> _
        Friend Function FormatScript(<NotLogged()> ByVal content As String) As ServiceResponse(Of ScriptContentDTO) Implements IRuleService.FormatScript

            ' Formatting uses all three flags True, the same as SaveScript, whereas the read paths
            ' (LoadScript, GetAuditContent) pass True, False, False.
            content = ScriptFormatter.Format(content, True, True, True)
            Dim result As ScriptContentDTO = New ScriptContentDTO With {
                .Content = content
            }

            Return New ServiceResponse(Of ScriptContentDTO)(result)

        End Function


        <SessionOperation()> _
        Friend Function GetAuditContent(ByVal auditID As Long) As ServiceResponse(Of AuditContentDTO) Implements IRuleService.GetAuditContent

            ' The audit entry is fetched by its own id through the shared
            ' RuleScript.GetAuditContent, without loading the owning script, and is formatted with
            ' the read-path flags.
            Dim content As String = RuleScript.GetAuditContent(auditID)
            Dim result As AuditContentDTO = New AuditContentDTO With {
                .AuditID = auditID,
                .Content = ScriptFormatter.Format(content, True, False, False)
            }

            Return New ServiceResponse(Of AuditContentDTO)(result)

        End Function


        <SessionOperation()> _
        Friend Function GetAuditHistory(ByVal scriptID As Guid, ByVal maxResults As Integer) As ServiceResponse(Of AuditHistoryDTO) Implements IRuleService.GetAuditHistory

            ' Count comes from GetAuditCount and does not depend on maxResults, which is passed
            ' only to GetAuditEvents.
            Dim script As RuleScript = LoadRuleScript(scriptID)
            Dim result As AuditHistoryDTO = New AuditHistoryDTO With {
                .Count = script.GetAuditCount(),
                .Items = script.GetAuditEvents(maxResults)
            }

            Return New ServiceResponse(Of AuditHistoryDTO)(result)

        End Function


        <SessionOperation()> _
        Friend Function GetReferences(ByVal scriptIDs As GuidCollection) As ServiceResponse(Of ScriptReferencesDTO) Implements IRuleService.GetReferences

            ' ScriptReferences.GetReferences is passed to the cache as a loader delegate;
            ' SaveScript clears a saved script's entries in this cache.
            Dim result = ScriptReferenceCache.Instance.
                GetReferences(scriptIDs, AddressOf ScriptReferences.GetReferences)

            Return New ServiceResponse(Of ScriptReferencesDTO)(result)

        End Function


        <SessionOperation()> _
        Friend Function GetCanvasReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection) Implements IRuleService.GetCanvasReferenceTree

            ' Both reference trees are built directly by ScriptReferences and bypass
            ' ScriptReferenceCache.
            Return New ServiceResponse(Of ReferenceTreeNodeCollection)(ScriptReferences.GetCanvasTree())

        End Function


        <SessionOperation()> _
        Friend Function GetScriptReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection) Implements IRuleService.GetScriptReferenceTree

            Return New ServiceResponse(Of ReferenceTreeNodeCollection)(ScriptReferences.GetScriptTree())

        End Function


        <SessionOperation()> _
        Friend Function LoadScript(ByVal id As Guid, ByVal content As Boolean) As ServiceResponse(Of RuleScriptDTO) Implements IRuleService.LoadScript

            Dim script As RuleScript = LoadRuleScript(id)
            Dim result As RuleScriptDTO = New RuleScriptDTO With {
                .Id = script.Id,
                .Category = script.Category,
                .Name = script.Name,
                .Description = script.Description,
                .IsBuiltIn = script.IsBuiltIn,
                .CreatedBy = script.CreatedBy,
                .CreatedDate = script.CreatedDate,
                .ChangedBy = script.ChangedBy,
                .ChangedDate = script.ChangedDate
            }

            ' The script body is read and formatted only when the caller asks for content;
            ' otherwise Content stays unset and only metadata is returned.
            If content Then
                result.Content = ScriptFormatter.Format(script.GetStringContent(), True, False, False)
            End If

            Return New ServiceResponse(Of RuleScriptDTO)(result)

        End Function


        ''' <summary>
        ''' Order matters: clear RuleSetCache, validate and format content, check ChangedDate, apply
        ''' rename and metadata, update content and cache, dispose the transaction, then clear
        ''' reference-cache entries.
        ''' </summary>
        <SessionOperation(Transaction:=False, CommitOnEntry:=True)>
        Friend Function SaveScript(ByVal src As RuleScriptDTO, ByVal confirmed As Boolean) As ServiceResponse(Of ScriptContentDTO) Implements IRuleService.SaveScript


            'clear script cache
            RuleSetCache.Instance.Clear()

            'load the script to update
            Dim rules As RuleSet = Nothing
            Dim scriptContent As String = Nothing
            Dim transaction = New CoreTransaction()
            Try

                ' Blank or whitespace content leaves scriptContent and rules as Nothing, so only
                ' metadata is saved, the content and cache are not touched, and the returned
                ' Content is Nothing.
                If Not String.IsNullOrWhiteSpace(src.Content) Then

                    'format content
                    scriptContent = ScriptFormatter.Format(src.Content, True, True, True)
                    ' The RuleSet returned by validation is kept and handed to
                    ' RuleSetCache.Update, so the saved content is not parsed again.
                    rules = ScriptValidator.ValidateRules(src)

                End If

                'load the script to update
                Dim dst As RuleScript = LoadRuleScript(src.Id.Value)

                'confirm script has not changed (since it was opened)
                If Not confirmed AndAlso src.ChangedDate <> dst.ChangedDate Then
                    ' Unless the caller has confirmed an overwrite, a ChangedDate that differs
                    ' from the stored one aborts the save before anything is changed.
                    Throw New ServiceException(IRuleService.Error.ScriptHasChanged, "The Rule script has changed since it was opened.")
                End If

                'validate name & description (not for built-in Scripts)
                If Not dst.IsBuiltIn Then
                    ' Built-in scripts skip validation and keep their name, category and
                    ' description; only their content can change.
                    ScriptValidator.Validate(src)

                    'update dst name (if changed)
                    If Not String.Equals(src.Name, dst.Name, StringComparison.OrdinalIgnoreCase) Then
                        'validate name is unique
                        ScriptValidator.ValidateNameIsUnique(src.Name)
                        ' UpdateReferences reads the old name from dst.Name, so it must run before
                        ' the assignment below. Because the comparison ignores case, renaming
                        ' "Tax" to "tax" skips this block and the stored name stays "Tax".
                        UpdateReferences(dst, src.Name)
                        dst.Name = src.Name
                    End If

                    'update dst category & description
                    dst.Category = src.Category
                    dst.Description = src.Description
                End If

                ' Content and cache are updated together, and only when non-blank content was
                ' supplied and validated.
                If scriptContent IsNot Nothing Then

                    'update dst content
                    dst.SetStringContent(scriptContent)

                    'update cache
                    RuleSetCache.Instance.Update(dst, rules)

                End If

            Finally
                ' dispose transaction so it
                ' is no longer the current transaction
                ' (so that clearing references does not detect the uncommitted
                '  transaction)
                If transaction IsNot Nothing Then
                    DirectCast(transaction, IDisposable).Dispose()
                End If
            End Try


            'clear references to script (or any script refered to by script)
            ScriptReferenceCache.Instance.ClearReferencesToScripts(src.Id.Value)
            ' Entries are cleared in both directions because a rename changes what refers to this
            ' script, and new content may change what it refers to.
            ScriptReferenceCache.Instance.ClearReferencesFromScripts(src.Id.Value)

            'return ScriptContent
            Dim result = New ScriptContentDTO With {
                .Content = scriptContent
            }

            Return New ServiceResponse(Of ScriptContentDTO)(result)

        End Function


        <ServiceOperation()> _
        Friend Function PackScripts() As ServiceResponse(Of TaskDTO) Implements IRuleService.PackScripts

            ' Packing, unpacking, background execution and batch execution all follow the
            ' DeleteScripts pattern: the task runner returns a TaskDTO that is wrapped and
            ' returned.
            Dim task As TaskDTO = PackTask.Run()
            Return New ServiceResponse(Of TaskDTO)(task)

        End Function


        <ServiceOperation()> _
        Friend Function UnPackScripts(ByVal req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.UnPackScripts

            Dim task As TaskDTO = UnPackTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)

        End Function


        <SessionOperation()> _
        Friend Function ExecuteRules(ByVal req As ExecuteRequest) As ServiceResponse(Of ScriptResponse) Implements IRuleService.ExecuteRules

            'validate request
            If req.ScriptID Is Nothing AndAlso
                String.IsNullOrWhiteSpace(req.ScriptName) Then
                ' Either an ID or a non-blank name is enough; a request with neither is rejected
                ' before any cache lookup.
                Throw New InvalidOperationException("Rule Script ID or Name is required.")
            End If

            Dim result = New ScriptResponse()

            'find set of rules to execute
            Dim rules As RuleSet = GetRuleSet(req)

            'create Rules.Context
            Dim args = New EntityContextArgs With {
                .EntityID = req.EntityID.GetValueOrDefault(),
                .RowID = req.RowID.GetValueOrDefault(),
                .ListExtensionID = req.ListExtensionID,
                .EventName = req.EventName,
                .Context = req.Context
            }
            ' A missing EntityID or RowID becomes 0 through GetValueOrDefault before the context
            ' is built.
            Dim ctx = New EntityContext(args)

            'init warning & info messages
            If rules Is Nothing Then
                ' With no rule set, the context is only flushed and an otherwise empty
                ' ScriptResponse is returned.
                ctx.Flush()
            Else

                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Executing '{0}' rules ...", rules.ScriptName)
                End If

                'get target entity
                Dim entity As EntityBase = ctx.GetTargetEntity(0)
                ' The target entity's state is captured before execution so that AddChanges can
                ' later report what the rules changed.
                Dim beforeChange = New EntityState(entity)

                'execute rules
                Try
                    rules.Execute(ctx)
                Catch ex As RuleException
                    ' RuleException tags are carried into the ServiceException. Code 1 marks
                    ' execution failures, while GetRuleSet uses 0 for lookup failures.
                    Throw New ServiceException(ex, 1, ex.Message).AddTags(ex.Tags)
                Catch ex As Exception
                    Throw New ServiceException(ex, 1, ex.Message)
                End Try

                'create result
                result.EventName = ctx.EventName
                result.Context = New ContextValueCollection(ctx.Values)
                result.Prompt = ctx.GetPrompt()
                result.Redirect = ctx.GetRedirect()
                If ctx.HasErrors Then
                    ' Errors take precedence over a prompt that asks for rollback. Both rollback
                    ' branches skip Flush, alerts and change reporting. A Nothing prompt makes
                    ' Prompt?.Rollback Nothing, which the If treats as False.
                    CoreTransaction.Rollback(True)
                    result.ScriptErrors = New ScriptErrors(ctx.Errors)
                ElseIf result.Prompt?.Rollback Then
                    CoreTransaction.Rollback(True)
                Else
                    ctx.Flush()
                    If ctx.HasAlerts Then result.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
                    ' Alerts and entity changes are reported only on the flushed path.
                    beforeChange.AddChanges(result)
                End If

                If Log.IsDebugEnabled Then
                    Log.DebugFormat("'{0}' rules executed.", rules.ScriptName)
                End If

            End If

            Return New ServiceResponse(Of ScriptResponse)(result)

        End Function


        <ServiceOperation()> _
        Friend Function ExecuteRulesTask(ByVal req As ExecuteRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.ExecuteRulesTask

            Dim task As TaskDTO = ExecuteTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)

        End Function


        <ServiceOperation()> _
        Friend Function BatchExecuteRules(ByVal req As BatchExecuteRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.BatchExecuteRules

            Dim task = BatchExecuteTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)

        End Function

#End Region

#Region " Methods "

        Private Shared Function GetRuleSet(ByVal req As ExecuteRequest) As RuleSet

            Try
                'load rules from cache
                Return RuleSetCache.GetRuleSet(req.ScriptID, req.ScriptName)

            Catch ex As RuleException
                ' Logging happens only when debug is enabled, even though Warn and Error are used;
                ' the exception is rethrown as a ServiceException either way.
                If Log.IsDebugEnabled Then Log.Warn(ex.Message, ex)
                Throw New ServiceException(ex, 0, ex.Message).AddTags(ex.Tags)

            Catch ex As Exception
                If Log.IsDebugEnabled Then Log.Error(ex.Message, ex)
                Throw New ServiceException(ex, 0, ex.Message)

            End Try

        End Function


        Private Shared Function LoadRuleScript(id As Guid) As RuleScript

            Dim script As RuleScript = RuleScript.Load(id)
            If script Is Nothing Then
                ' Used by every lookup by id, so callers never receive a Nothing script.
                Throw New ServiceException(IRuleService.Error.ScriptNotFound, My.Resources.RULE_SCRIPT_NOT_FOUND)
            End If

            Return script

        End Function


        ''' <summary>
        ''' Rewrites the content of each script listed by ListReferencesFromScripts. Blank contents
        ''' are skipped because XElement.Parse would fail on them.
        ''' </summary>
        Private Sub UpdateReferences(ByVal dst As RuleScript, ByVal newName As String)

            'get name before update
            Dim oldName = dst.Name

            'update referencing scripts
            For Each script In dst.ListReferencesFromScripts()

                'get sript content
                Dim content = script.GetStringContent()

                'update script reference name
                If Not String.IsNullOrWhiteSpace(content) Then
                    content = UpdateReferences(oldName, newName, content)
                    script.SetStringContent(content)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Whitespace is preserved on load and formatting is disabled on save, so only the changed
        ''' name attributes differ from the input text.
        ''' </summary>
        Private Shared Function UpdateReferences(ByVal oldName As String,
            ByVal newName As String, ByVal content As String) As String

            'load XML
            Dim root = XElement.Parse(content, LoadOptions.PreserveWhitespace)

            'replace references to oldName with newName
            Dim xpath = "//*[self::execute or self::include or self::is-script or self::script][@name]"
            ' Only execute, include, is-script and script elements at any depth are changed, with
            ' an exact case-sensitive match: <include name="Old"/> becomes name="New", but
            ' name="old" is left unchanged.
            For Each elem In root.XPathSelectElements(xpath).Where(Function(e) CStr(e.Attribute("name")) = oldName)
                elem.SetAttributeValue("name", newName)
            Next

            'format (and return) updated content
            Return root.ToString(SaveOptions.DisableFormatting)

        End Function

#End Region

    End Class

End Namespace
