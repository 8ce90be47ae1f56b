' Holds the state of one rule run against an entity record: the current data access target, entity
' and extension caches, a data-tag session, report text, and any prompt or redirect a rule
' requests. The constructor sets the run's flags and first target from an EntityContextArgs.
' PushTarget/PopTarget or ExecuteUsing swap the target for a while and must stay paired so DAL
' returns to the outer record. Tag replacement, lookups and extension checks all read the current
' DAL. After a run, GetPrompt, GetRedirect and GetReport expose the results, with a redirect
' taking precedence over a prompt.
Imports System.Text
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Server.Services.Tasks
Imports Newtonsoft.Json.Linq
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Resources
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Rules.Internals.Validation
Imports LorroZa.Core.Variables
Imports LorroZa.Services.Rules

Public Class EntityContext : Inherits Context

    Private _dal As ExtensionDAL

    Private ListExtension As Extension

    Private ListExtensionID As Integer?

    ''' <summary>
    ''' EntCache and ExtCache are handed to the data-tag session in the constructor, so lookups made
    ''' here and those made while resolving tags share one set of cached entities and extensions.
    ''' </summary>
    Private ReadOnly EntCache As New EntityCache
    Private ReadOnly ExtCache As New ExtensionCache
    ''' <summary>
    ''' Resources, the target stack and the report builder are created lazily, in non-thread-safe
    ''' Lazy mode, only on first use; GetReport relies on IsValueCreated to tell whether anything
    ''' was ever reported.
    ''' </summary>
    Private ReadOnly ResCache As New Lazy(Of ResourceCache)(False)

    Private ReadOnly Session As DataTagSession
    Private ReadOnly TargetStack As New Lazy(Of Stack(Of ExtensionDAL))(False)
    Private ReadOnly Report As New Lazy(Of StringBuilder)(False)
    Friend ReadOnly Attachments As New ScopedAttachments(Me)

    Public Property ReportJSON As JObject
    Public ReadOnly Property EventName As String
    Public ReadOnly Property IsJob As Boolean
    Public ReadOnly Property Task As ServiceTask

    Public ReadOnly Property ValidationErrors As New ErrorList
    Public ReadOnly Property HasValidationErrors As Boolean
        Get
            ' True only once the list has been created and holds at least one entry, so checking
            ' it never forces the list into existence.
            Return ValidationErrors.IsValueCreated AndAlso ValidationErrors.Value.Count > 0
        End Get
    End Property

    Friend Property DAL As ExtensionDAL
        Get
            Return _dal
        End Get
        Private Set(value As ExtensionDAL)
            _dal = value
        End Set
    End Property
    Friend ReadOnly Property IsPromptIgnored As Boolean
    Friend ReadOnly Property IsRedirectIgnored As Boolean
    Friend ReadOnly Property IsReport As Boolean
    Friend ReadOnly Property Parent As EntityBase
    Friend ReadOnly Property Decision As ProcessDecision
    Friend ReadOnly Property Variable As SystemVariable
    Friend Property Prompt As PromptDTO
    Friend Property Redirect As RedirectDTO

    Public Sub New(args As EntityContextArgs)
        _EventName = args.EventName
        _IsJob = args.IsJob
        _IsReport = args.IsReport
        _IsPromptIgnored = args.IsPromptIgnored
        _IsRedirectIgnored = args.IsRedirectIgnored
        _Decision = args.Decision
        _Parent = args.Parent
        _Task = args.Task
        _Variable = args.Variable
        If args.Context IsNot Nothing Then Values.SetValues(args.Context)
        ' In this single-line If, the colon-joined statements all belong to the Else branch: a
        ' supplied extension sets both the object and its Id, otherwise only the ID is kept and
        ' GetListExtension resolves it later.
        If args.ListExtension Is Nothing Then ListExtensionID = args.ListExtensionID Else ListExtension = args.ListExtension : ListExtensionID = args.ListExtension.Id
        DAL = ExtensionSession.GetCurrent().GetDAL(args.EntityID, args.RowID)
        Session = New DataTagSession(Nothing, EntCache, ExtCache, Parent)
    End Sub

    Public Sub Flush()
        ExtensionSession.GetCurrent().Flush()
    End Sub

    Public Function GetEntity(entID As Integer) As EntityBase
        Return EntCache.GetEntity(entID)
    End Function

    Public Function GetTargetEntity(Optional depth As Integer = 0) As EntityBase
        Return EntCache.GetEntity(DAL.EntId, depth)
    End Function

    Public Function GetPrompt() As PromptDTO
        Dim p = Prompt
        ' A prompt is suppressed whenever GetRedirect would return a redirect, and also when
        ' errors or alerts exist unless the prompt allows them.
        If p IsNot Nothing AndAlso GetRedirect() Is Nothing AndAlso (Not HasErrors OrElse p.AllowOnError) AndAlso (Not HasAlerts OrElse p.AllowOnAlert) Then
            ' The prompt is stamped with the current target record, the list extension ID and a
            ' ContextValueCollection built from the context values, so its handler knows where the
            ' run stood; the stamp is rewritten on each call.
            p.Context = New PromptContextDTO With {.EntityID = DAL.EntId, .RowID = DAL.RowId, .ListExtensionID = ListExtensionID, .Values = New ContextValueCollection(Values)}
            Return p
        End If
        Return Nothing
    End Function

    Public Function GetRedirect() As RedirectDTO
        Dim r = Redirect
        ' Same gate as the prompt: existing errors or alerts block the redirect unless it opts in
        ' through AllowOnError or AllowOnAlert.
        If r IsNot Nothing AndAlso (Not HasErrors OrElse r.AllowOnError) AndAlso (Not HasAlerts OrElse r.AllowOnAlert) Then
            Return r
        End If
        Return Nothing
    End Function

    Public Function GetReport() As String
        If Not Report.IsValueCreated Then Return Nothing
        Return Report.Value.ToString()
    End Function

    Public Function ReplaceTags(text As String, vars As LocalVariables) As String
        ' Variables are pushed only when given and popped in Finally, keeping the session's
        ' variable stack balanced even if replacement throws.
        If vars IsNot Nothing Then PushVariables(vars)
        Try
            Return Session.ReplaceTags(text, DAL.EntId, DAL.RowId)
        Finally
            If vars IsNot Nothing Then PopVariables()
        End Try
    End Function

#Region " Public/Internal API "

    ''' <summary>
    ''' Runs a block against another record and then restores the previous target. The nested
    ''' DAL is flushed before PopTarget. Reversing the order would flush the outer DAL and leave
    ''' the nested one unflushed. The target is popped even when the flush throws, and a flush
    ''' failure after a failed block gives way to the block's own exception.
    ''' </summary>
    Friend Function ExecuteUsing(node As TreeNode, entID As Integer, Optional rowID As Integer = 0) As Control
        PushTarget(entID, rowID)
        Dim completed As Boolean = False
        Try
            Dim result = Me.ExecuteBlock(node)
            completed = True
            Return result
        Finally
            ' When the block completed, the filter is false and a flush failure propagates to the
            ' caller.
            Try
                DAL.Flush()
            Catch When Not completed
                ' The block's own exception is the one propagated.
            Finally
                PopTarget()
            End Try
        End Try
    End Function

    Friend Sub PushTarget(entID As Integer, Optional rowID As Integer = 0)
        ' The current DAL is saved so PopTarget can restore it; the stack is created on the first
        ' push.
        TargetStack.Value.Push(DAL)
        DAL = ExtensionSession.GetCurrent().GetDAL(entID, rowID)
    End Sub

    Friend Sub PopTarget()
        ' Must follow a matching PushTarget; on an empty stack Stack.Pop throws
        ' InvalidOperationException.
        DAL = TargetStack.Value.Pop()
    End Sub

    Friend Function GetEntity(entID As Integer, depth As Integer) As EntityBase
        Return EntCache.GetEntity(entID, depth)
    End Function

    Friend Function GetEntity(entID As Integer, customID As String) As EntityBase
        Return EntCache.GetEntity(entID, customID)
    End Function

    Friend Function GetFile(node As TreeNode) As Core.Files.File
        ' No target entity yields Nothing, while a target that exists but is not a file is a rule
        ' error.
        Dim entity = GetTargetEntity()
        If entity Is Nothing Then Return Nothing
        Dim file = TryCast(entity, Core.Files.File)
        If file Is Nothing Then Throw New RuleException(node, "Target entity is not a file.")
        Return file
    End Function

    Friend Function GetListExtension() As Extension
        ' Resolves the ID on first use. An extension found but not a list clears both fields so
        ' later calls stop looking it up; one not found leaves the ID, so the lookup is tried
        ' again.
        If ListExtension Is Nothing AndAlso Me.ListExtensionID.HasValue Then
            ListExtension = ExtCache.GetExtension(Me.ListExtensionID.Value)
            If ListExtension IsNot Nothing AndAlso Not ListExtension.IsList Then ListExtension = Nothing : Me.ListExtensionID = Nothing
        End If
        Return ListExtension
    End Function

    Friend Function SetListExtension(lex As Extension) As Extension
        ' A non-list extension counts as clearing, so the ID and object stay in step. The prior
        ' field is returned for restoring; if only an ID had been set and never resolved, that is
        ' Nothing.
        If lex IsNot Nothing AndAlso Not lex.IsList Then lex = Nothing
        Dim old = ListExtension
        ListExtension = lex
        Me.ListExtensionID = If(lex Is Nothing, CType(Nothing, Integer?), lex.Id)
        Return old
    End Function

    Friend Function LoadExtension(node As TreeNode, id As String, Optional validate As Boolean = True) As Extension
        Dim ext = ExtCache.GetExtension(id)
        If ext Is Nothing Then Throw New RuleException(node, "Extension '{0}' not found.", id)
        ' Validation rejects a list extension unless it is the one bound to this context; pass
        ' validate False to skip that check.
        If validate Then ValidateExtension(node, ext)
        Return ext
    End Function

    Friend Function LoadExtensionColumn(node As TreeNode, id As String, Optional idTerm As Term = Nothing) As ExtensionColumn
        id = GetID(node, id, idTerm)
        Dim col = ExtCache.GetExtensionColumn(id)
        If col Is Nothing Then Throw New RuleException(node, "Extension Column '{0}' not found.", id)
        ' The column's owning extension is always validated, so columns of a foreign list
        ' extension are rejected.
        ValidateExtension(node, col.Extension)
        Return col
    End Function

    Friend Function LoadListItem(node As TreeNode, itemID As Integer) As SelectionListItem
        Dim item = ExtCache.GetListItem(itemID)
        If item Is Nothing Then Throw New RuleException(node, "List Item '{0}' not found.", itemID)
        Return item
    End Function

    Friend Function LoadListItem(node As TreeNode, col As ListColumn, itemID As String) As SelectionListItem
        Dim item As SelectionListItem = Nothing
        ' A column without a selection list matches no item and falls through to the same
        ' not-found error.
        If col.SelectionList IsNot Nothing Then item = ExtCache.GetListItem(col.SelectionList.Id, itemID)
        If item Is Nothing Then Throw New RuleException(node, "Selection List Item not found: {0}", itemID)
        Return item
    End Function

    Friend Function GetID(node As TreeNode, id As String, idTerm As Term) As String
        If idTerm IsNot Nothing Then
            ' The term's evaluated string overrides the literal; a blank result is reported
            ' against the term's own node rather than the calling node.
            id = idTerm.GetString(Me)
            If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, "ID term must have a value.")
        End If
        Return id
    End Function

    Friend Function GetItemID(node As TreeNode, itemID As String, itemTerm As Term) As String
        If itemTerm IsNot Nothing Then
            itemID = itemTerm.GetString(Me)
            If String.IsNullOrWhiteSpace(itemID) Then Throw New RuleException(itemTerm.Node, "Item term must have a value.")
        End If
        Return itemID
    End Function

    Friend Function GetResource(path As String, validate As Func(Of Resource, Boolean)) As Resource
        Return ResCache.Value.GetResource(path, validate)
    End Function

    Friend Sub PopVariables()
        Session.PopVariables()
    End Sub

    Friend Sub PushVariables(vars As LocalVariables)
        Session.PushVariables(vars)
    End Sub

    Friend Function ReplaceTag(node As TreeNode, url As String) As String
        Return ReplaceTag(node, url, DAL.EntId, DAL.RowId)
    End Function

    Friend Function ReplaceTag(node As TreeNode, url As String, entID As Integer, Optional rowID As Integer = 0) As String
        ' The error callback turns any data-tag failure into a RuleException tied to the rule
        ' node, carrying the tag error's code and message; it always throws, so no fallback value
        ' is produced.
        Return Session.GetString(url, entID, rowID, Nothing,
            Function(ex As DataTagException)
                Throw New RuleException(node, ex, "ERROR {0}: {1}", ex.Code, ex.Message)
            End Function)
    End Function

    Friend Function ReplaceTags(node As TreeNode, text As String) As String
        ' Unlike the public overload, no local variables are pushed; the text resolves against the
        ' current target with whatever variables the session already holds.
        Return Session.ReplaceTags(text, DAL.EntId, DAL.RowId)
    End Function

    Friend Sub ReportAppend(text As String)
        ' Null or empty text is skipped so it never creates the builder on its own.
        If Not String.IsNullOrEmpty(text) Then Report.Value.Append(text)
    End Sub

#End Region

#Region " Private API "

    Private Sub ValidateExtension(node As TreeNode, ext As Extension)
        ' Non-list extensions always pass; a list extension must be the very one resolved for this
        ' context, and the error names the expected one by CustomId, falling back to Name when
        ' CustomId is blank.
        If ext.IsList Then
            Dim lex = GetListExtension()
            If lex Is Nothing Then Throw New RuleException(node, "List Data Extensions are not allowed in this context.")
            If ext.Id <> lex.Id Then Throw New RuleException(node, "Specified List Data Extension not allowed in this context.").AddTag("Expected", If(String.IsNullOrWhiteSpace(lex.CustomId), lex.Name, lex.CustomId))
        End If
    End Sub

#End Region

End Class

''' <summary>
''' Carries the settings the EntityContext constructor copies; when ListExtension is set it wins
''' over ListExtensionID.
''' </summary>
Public NotInheritable Class EntityContextArgs

    Public Sub New()
    End Sub
    ''' <summary>
    ''' This overload ignores prompts and redirects by default, while the parameterless constructor
    ''' leaves both flags False.
    ''' </summary>
    Public Sub New(task As ServiceTask, Optional isPromptIgnored As Boolean = True, Optional isRedirectIgnored As Boolean = True)
        Me.Task = task
        Me.IsPromptIgnored = isPromptIgnored
        Me.IsRedirectIgnored = isRedirectIgnored
    End Sub

    Public Property EntityID As Integer
    Public Property RowID As Integer
    Public Property ListExtension As Extension
    Public Property ListExtensionID As Integer?
    Public Property IsJob As Boolean
    Public Property IsReport As Boolean
    Public Property IsPromptIgnored As Boolean
    Public Property IsRedirectIgnored As Boolean
    Public Property Decision As ProcessDecision
    Public Property Parent As EntityBase
    Public Property Task As ServiceTask
    Public Property Variable As SystemVariable
    Public Property EventName As String
    Public Property Context As IDictionary(Of String, Object)

End Class
