' Shared helpers for the canvas form services: they load entities and entity types by ID, turn an
' incoming document into checked content, and validate and save form fields. They also run a form
' script's rule set. Problems are gathered in the response's ValidationErrors, keyed by field ID,
' or in its ScriptErrors. SubmitForm, ValidateName and ExecuteRules throw RollbackException once
' any errors are present, so the caller's work can be undone. ExecuteRules hands rule validation
' errors to AddValidationErrors, which maps each one back to a field in the document and uses
' BuiltinTypes for the built-in kinds.
Imports Sydatra.Logging
Imports Sydatra.Rules
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Internals.Validation
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Rules
Imports Sydatra.Server.Services.ServiceException

Namespace Services.Canvas.Forms
    Friend MustInherit Class FormBase
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of FormBase)()

        ''' <summary>
        ''' Maps a rule validation field kind to the concrete built-in field class, so
        ''' AddValidationErrors can find the field a rule error refers to. Extension and Context
        ''' kinds are matched elsewhere and are not listed here. The indexer throws for any other
        ''' kind that is missing from this map, but only when a built-in field in the form is tested
        ''' against it.
        ''' </summary>
        Private Shared ReadOnly BuiltinTypes As Dictionary(Of Global.LorroZa.Core.Rules.Internals.Validation.FieldType, System.Type) = _
            New Dictionary(Of Global.LorroZa.Core.Rules.Internals.Validation.FieldType, System.Type) From {
                {Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Icon, GetType(EntityIconField)},
                {Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Name, GetType(EntityNameField)},
                {Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Description, GetType(EntityDescriptionField)},
                {Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Parent, GetType(EntityParentField)},
                {Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Process, GetType(EntityProcessField)}
            }

        ''' <summary>
        ''' Active entities pass. An entity flagged InActive gets a Pending error. Any other entity
        ''' that is not active is reported as being in the Recycle Bin.
        ''' </summary>
        Protected Shared Sub CheckStatus(ent As EntityBase)
            If ent.IsActive Then Return
            If ent.InActive Then
                Throw New ServiceException(ServiceError.Pending, "{0} is not active.", ent.Name)
            Else
                Throw New ServiceException(ServiceError.RecycleBin, "{0} is in the Recycle Bin.", ent.Name)
            End If
        End Sub

        ''' <summary>
        ''' Runs three checks in order: the static hash, the dynamic hash, and then a match against
        ''' the server's current hash for the document ID. The first two mean the content does not
        ''' fit its own hashes and report "not valid". The last means the content is consistent but
        ''' stale, and reports "out of date".
        ''' </summary>
        Protected Shared Function Convert(src As Global.LorroZa.Services.Canvas.DocumentDTO) As DocumentContent
            Dim doc As DocumentContent = CanvasConverter.Convert(src)
            Try
                doc.VerifyHash()
            Catch e As ValidationException
                If Log.IsDebugEnabled Then Log.Debug("Invalid hash.", e)
                Throw New ServiceException(ServiceError.HashInvalid, My.Resources.CANVAS_HASH_NOT_VALID)
            End Try
            Try
                doc.VerifyHashDynamic()
            Catch e As ValidationException
                If Log.IsDebugEnabled Then Log.Debug("Invalid dynamic hash.", e)
                Throw New ServiceException(ServiceError.HashInvalid, My.Resources.CANVAS_HASH_NOT_VALID)
            End Try
            ' The comparison is ordinal, and two Nothing values count as equal.
            If Not String.Equals(CanvasDocument.GetHash(doc.ID), doc.Hash) Then
                Throw New ServiceException(ServiceError.HashInvalid, My.Resources.CANVAS_HASH_OUT_OF_DATE)
            End If
            Return doc
        End Function

        ''' <summary>
        ''' For example, a type named "Task" gives "New Task".
        ''' </summary>
        Protected Shared Function GetDefaultName(entType As EntityType) As String
            Return $"New {entType.Name}"
        End Function

        Protected Shared Function LoadEntity(entID As Integer) As EntityBase
            Dim ent As EntityBase = PersistableBase(Of EntityBase, Integer).Load(entID)
            If ent Is Nothing Then Throw New ServiceException(ServiceError.EntityNotFound, My.Resources.CANVAS_ENTITY_NOT_FOUND)
            Return ent
        End Function

        Protected Shared Function LoadEntityType(entTypeID As Integer) As EntityType
            Dim entType As EntityType = PersistableBase(Of EntityType, Integer).Load(entTypeID)
            ' The missing ID is attached as a tag so the error says which type was asked for.
            If entType Is Nothing Then _
                Throw New ServiceException(ServiceError.EntityTypeNotFound, My.Resources.CANVAS_ENTITY_TYPE_NOT_FOUND) _
                    .AddTag("ID", entTypeID)
            Return entType
        End Function

        ''' <summary>
        ''' No ID means the entity has no parent and returns Nothing. An ID that loads nothing is a
        ''' dangling reference, so it gets its own ParentNotFound error.
        ''' </summary>
        Protected Shared Function LoadParent(entID As Integer?) As EntityBase
            If Not entID.HasValue Then Return Nothing
            Dim ent As EntityBase = PersistableBase(Of EntityBase, Integer).Load(entID.Value)
            If ent Is Nothing Then Throw New ServiceException(ServiceError.ParentNotFound, My.Resources.CANVAS_PARENT_NOT_FOUND)
            Return ent
        End Function

        ''' <summary>
        ''' Every field in the form is visited before any rollback, so the response lists every
        ''' failing field, not just the first. A field that already has errors is reported and never
        ''' saved.
        ''' </summary>
        Protected Shared Sub SubmitForm(rsp As SubmitResponse, script As FormScript, doc As DocumentContent,
                                        ctx As ICanvasContext, Optional formID As String = Nothing, Optional isBatch As Boolean = False)
            For Each field As FormField In doc.GetElements(Of FormField)(Function(f As FormField) f.InForm(formID))
                If field.HasErrors Then
                    rsp.ValidationErrors(field.ID) = "Field has errors."
                    Continue For
                End If
                ' This runs before the batch filter, so context fields outside the batch still
                ' push their values into the script context.
                If TypeOf field Is ContextField Then CType(field, ContextField).SetContextValue(script.Context)
                If isBatch AndAlso Not field.InBatch Then Continue For
                Try
                    field.SaveField(ctx)
                Catch e As ValidationException
                    rsp.ValidationErrors(field.ID) = e.Message
                End Try
            Next
            ' The check covers any errors already in rsp from earlier steps, not only those added
            ' in this loop.
            If rsp.HasValidationErrors Then Throw New RollbackException
        End Sub

        ''' <summary>
        ''' Collects errors only and never throws. Nothing is passed to InForm here, unlike
        ''' SubmitForm, which takes a formID.
        ''' </summary>
        Protected Shared Sub ValidateForm(rsp As ValidateResponse, doc As DocumentContent)
            For Each field As FormField In doc.GetElements(Of FormField)(Function(f As FormField) f.InForm(Nothing))
                Try
                    field.ValidateField()
                Catch e As ValidationException
                    rsp.ValidationErrors(field.ID) = e.Message
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Acts only when the entity's name is blank. Each blank name field gets an error unless it
        ''' already has one. The rollback also fires for errors left by earlier steps. If the name
        ''' is blank but no name field is blank and rsp has no other errors, nothing is thrown.
        ''' </summary>
        Protected Shared Sub ValidateName(rsp As SubmitResponse, ent As EntityBase, doc As DocumentContent)
            If String.IsNullOrWhiteSpace(ent.Name) Then
                For Each f As EntityNameField In doc.GetElements(Of EntityNameField)(Function(x As EntityNameField) String.IsNullOrWhiteSpace(x.Value))
                    If rsp.ValidationErrors.ContainsKey(f.ID) Then Continue For
                    rsp.ValidationErrors(f.ID) = $"{f.GetLabel()} must have a value."
                Next
                If rsp.HasValidationErrors Then Throw New RollbackException()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing when the script has no rule set. Reading ctx.EntityID.Value requires the
        ''' context to carry an entity ID. Rule failures are wrapped as RuleExecutionError, and a
        ''' RuleException's tags are kept.
        ''' </summary>
        Protected Shared Sub ExecuteRules(rsp As SubmitResponse, script As FormScript, doc As DocumentContent, ctx As ICanvasContext,
                                          Optional formID As String = Nothing, Optional lexID As Integer? = Nothing)
            Dim rules As RuleSet = GetRuleSet(script)
            If rules Is Nothing Then Return
            If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", rules.ScriptName)
            Dim ctxArgs As New EntityContextArgs With {
                .EntityID = ctx.EntityID.Value,
                .RowID = ctx.RowID,
                .ListExtensionID = lexID,
                .EventName = script.EventName,
                .Context = script.Context
            }
            Dim etx As New EntityContext(ctxArgs)
            Try
                rules.Execute(etx)
            Catch e As RuleException
                Throw New ServiceException(e, ServiceError.RuleExecutionError, e.Message).AddTags(e.Tags)
            Catch e As Exception
                Throw New ServiceException(e, ServiceError.RuleExecutionError, e.Message)
            End Try
            If Log.IsDebugEnabled Then Log.DebugFormat("'{0}' rules executed.", rules.ScriptName)
            ' Event name, context values, prompt and redirect are copied only when the rules
            ' raised no validation errors.
            If etx.HasValidationErrors Then
                AddValidationErrors(rsp, etx, doc, formID)
            Else
                rsp.EventName = etx.EventName
                rsp.Context = New ContextValueCollection(etx.Values)
                rsp.Prompt = etx.GetPrompt()
                rsp.Redirect = etx.GetRedirect()
            End If
            If etx.HasErrors Then rsp.ScriptErrors = New ScriptErrors(etx.Errors)
            ' This rolls back on script errors, including unmatched validation errors that
            ' AddValidationErrors added, on any validation errors, or when the prompt asks for
            ' rollback. A missing prompt counts as no rollback.
            If rsp.HasScriptErrors OrElse rsp.HasValidationErrors OrElse (If(rsp.Prompt?.Rollback, False)) Then Throw New RollbackException()
            ' Alerts are reached only when there is no rollback. They are appended to any alerts
            ' already on the response.
            If etx.HasAlerts Then
                If rsp.ScriptAlerts Is Nothing Then
                    rsp.ScriptAlerts = New ScriptAlerts(etx.Alerts)
                Else
                    rsp.ScriptAlerts.AddRange(etx.Alerts)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when the script has no ScriptID. Failures while the cache loads the rule
        ''' set are reported as BadRuleCode, which keeps them apart from errors raised at run time.
        ''' </summary>
        Private Shared Function GetRuleSet(req As FormScript) As RuleSet
            Try
                If req.ScriptID.HasValue Then Return RuleSetCache.Instance.GetRuleSet(req.ScriptID.Value)
            Catch e As RuleException
                Throw New ServiceException(e, ServiceError.BadRuleCode, e.Message).AddTags(e.Tags)
            Catch e As Exception
                Throw New ServiceException(e, ServiceError.BadRuleCode, e.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Each rule error goes to the first matching field in the form. A message already on that
        ''' field is kept, but the item still counts as placed. For example, an Extension error for
        ''' column 7 with no column 7 field in the form becomes a script error.
        ''' </summary>
        Private Shared Sub AddValidationErrors(rsp As SubmitResponse, etx As EntityContext, doc As DocumentContent, formID As String)
            For Each item As ErrorList.Item In etx.ValidationErrors.Value
                Dim hasError As Boolean = False
                If item.Type = Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Extension Then
                    ' ColumnID.Value is read only when the form holds extension fields, and it
                    ' must have a value then.
                    For Each field As ExtensionField In doc.GetElements(Of ExtensionField)(Function(f As ExtensionField) f.InForm(formID) AndAlso f.ColumnID = item.ColumnID.Value)
                        If Not rsp.ValidationErrors.ContainsKey(field.ID) Then rsp.ValidationErrors(field.ID) = item.Message
                        hasError = True
                        Exit For
                    Next
                ElseIf item.Type = Global.LorroZa.Core.Rules.Internals.Validation.FieldType.Context Then
                    For Each field As ContextField In doc.GetElements(Of ContextField)(Function(f As ContextField) f.InForm(formID) AndAlso String.Equals(f.ContextID, item.ContextID))
                        If Not rsp.ValidationErrors.ContainsKey(field.ID) Then rsp.ValidationErrors(field.ID) = item.Message
                        hasError = True
                        Exit For
                    Next
                Else
                    For Each field As BuiltInField In doc.GetElements(Of BuiltInField)(Function(f As BuiltInField) f.InForm(formID) AndAlso f.GetType() Is BuiltinTypes(item.Type))
                        If Not rsp.ValidationErrors.ContainsKey(field.ID) Then rsp.ValidationErrors(field.ID) = item.Message
                        hasError = True
                        Exit For
                    Next
                End If
                If hasError Then Continue For
                If rsp.ScriptErrors Is Nothing Then rsp.ScriptErrors = New ScriptErrors()
                rsp.ScriptErrors.Add(item.Message)
            Next
        End Sub
    End Class
End Namespace
