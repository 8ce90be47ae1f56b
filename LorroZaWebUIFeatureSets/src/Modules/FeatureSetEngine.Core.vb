Namespace Modules

''' <summary>
''' Runs a target context through the feature set registered for its target type: the arbiter's
''' steps, the features' steps and the editors, calling the modules at each event.
''' </summary>
Public Class FeatureSetEngine

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Load loads the target and its features and builds the editors; Save writes the posted
    ''' features into the target and commits it; Refresh writes them into the target, then loads a
    ''' fresh context from it. Returns the processed context.
    ''' </summary>
    Public Shared Function Process(context As TargetContext, action As FeatureSetEngineAction, validate As Boolean) As TargetContext
        ' A missing context or arbiter is returned as it came, and no module runs, so a Nothing
        ' context gives back Nothing.
        If context Is Nothing OrElse context.Arbiter Is Nothing Then Return context
        ' The arbiter loads for every action, Save included, so posted features write into a
        ' freshly loaded target, and the target's type is known for the lookup below.
        context.Arbiter.Load()
        context.Arbiter.Loaded()
        ' Arbiters that name no resolvable TargetType (the generic ones, those naming a short name) are
        ' known by the type of the target they load.
        Dim definition = Configuration.Current.GetFeatureSet(If(context.Arbiter.GetTargetType, context.Arbiter.Target?.GetType))
        ' The two built-in modules come first, ahead of the definition's own modules; with no
        ' registered definition only these two run.
        Dim modules As New List(Of IFeatureSetModule) From {New ValidateFeaturesModule, New FeatureModifierValidation}
        If definition IsNot Nothing Then modules.AddRange(definition.Modules)

        ' Save and Commit both execute as a committing Save pass, while the requested action still
        ' travels in the event arguments so modules can tell them apart; an action that matches no
        ' case runs no pass.
        Select Case action
            Case FeatureSetEngineAction.Load
                Run(New Engine.EngineRun(context, definition, modules, action, FeatureSetEngineAction.Load, validate))
            Case FeatureSetEngineAction.Save, FeatureSetEngineAction.Commit
                Run(New Engine.EngineRun(context, definition, modules, action, FeatureSetEngineAction.Save, validate))
            Case FeatureSetEngineAction.Refresh
                ' Refresh saves without commit, so the posted values reach the target but the
                ' arbiter never commits them.
                Dim saveRun As New Engine.EngineRun(context, definition, modules, action, FeatureSetEngineAction.Save, validate)
                EngineSave(saveRun, False)
                saveRun.Args.SwitchContext()
                ' The returned context is the one taken after SwitchContext, so callers must use
                ' the return value rather than the context they passed in.
                context = saveRun.Args.Context
                ' The same module list serves both passes; this pass requests Refresh but executes
                ' Load.
                Run(New Engine.EngineRun(context, definition, modules, action, FeatureSetEngineAction.Load, validate))
        End Select
        Return context
    End Function

    Private Shared Sub Run(run As Engine.EngineRun)
        If run.Args.ExecutingAction = FeatureSetEngineAction.Load Then
            EngineLoad(run)
        Else
            ' Only Save and Commit reach this call, so only they commit; Refresh's own save call
            ' passes False.
            EngineSave(run, True)
        End If
    End Sub

    Private Shared Sub EngineLoad(run As Engine.EngineRun)
        Dim context = run.Args.Context
        run.Raise(FeatureSetEngineEventType.Start)
        ' A bound feature set is kept; otherwise the definition activates one, and failing that an
        ' empty set lets every event still be raised with no features.
        If context.FeatureSet Is Nothing AndAlso run.Definition IsNot Nothing Then context.FeatureSet = run.Definition.Activate(context)
        If context.FeatureSet Is Nothing Then context.FeatureSet = New FeatureSet

        run.Raise(FeatureSetEngineEventType.PrepareFeaturesStart)
        For Each feature In context.FeatureSet.GetFeatureList()
            ' A feature that fails its load conditions is dropped before any module prepares it,
            ' and it is never loaded.
            If Not feature.MeetsLoadConditions() Then
                context.FeatureSet.DropFeature(feature)
                Continue For
            End If
            ' Modules prepare each feature before its flex handlers are registered and before it
            ' loads.
            run.RaiseFeature(FeatureSetEngineEventType.PrepareFeatures, feature)
            feature.RegisterFlexHandlers()
            feature.Load()
        Next
        run.Raise(FeatureSetEngineEventType.PrepareFeaturesEnd)

        ' Processing starts only after every kept feature has loaded.
        ProcessFeatures(run)

        run.Raise(FeatureSetEngineEventType.PrepareEditorsStart)
        For Each group In context.FeatureSet.Groups
            Dim assembler = GetAssembler(group)
            For Each feature In group.Features
                For Each details In assembler.GetEditors(feature)
                    ' GroupId is set before the editor is added and raised, so modules see which
                    ' group it belongs to.
                    details.GroupId = group.ID
                    context.Editors.Add(details)
                    run.RaiseEditor(details)
                Next
            Next
        Next
        run.Raise(FeatureSetEngineEventType.PrepareEditorsEnd)
        run.Raise(FeatureSetEngineEventType.End)
    End Sub

    ''' <summary>
    ''' The posted features write into the target; with commit, the arbiter saves and commits it,
    ''' the features commit, and arbiter errors go to every feature's OnError.
    ''' </summary>
    Private Shared Sub EngineSave(run As Engine.EngineRun, commit As Boolean)
        Dim context = run.Args.Context
        run.Raise(FeatureSetEngineEventType.Start)
        If context.FeatureSet Is Nothing AndAlso run.Definition IsNot Nothing Then context.FeatureSet = run.Definition.Activate(context)
        If context.FeatureSet Is Nothing Then context.FeatureSet = New FeatureSet

        run.Raise(FeatureSetEngineEventType.PrepareFeaturesStart)
        ' Unlike the load pass, saving neither checks load conditions nor calls Load on the
        ' features.
        For Each feature In context.FeatureSet.GetFeatureList()
            run.RaiseFeature(FeatureSetEngineEventType.PrepareFeatures, feature)
            feature.RegisterFlexHandlers()
        Next
        run.Raise(FeatureSetEngineEventType.PrepareFeaturesEnd)

        ProcessFeatures(run)

        For Each feature In context.FeatureSet.GetFeatureList()
            ' The features write into the target before the arbiter saves it.
            feature.Save()
        Next
        context.Arbiter.Save()
        If commit Then
            ' The order is arbiter commit, then each feature's commit, then Complete; errors are
            ' read only afterwards.
            context.Arbiter.Commit()
            For Each feature In context.FeatureSet.GetFeatureList()
                feature.Commit()
            Next
            context.Arbiter.Complete()
            ' Error dispatch needs the concrete Arbiter class; other IArbiter implementations skip
            ' it, and each feature receives the whole error list.
            Dim arbiter = TryCast(context.Arbiter, Arbiter)
            If arbiter IsNot Nothing AndAlso arbiter.Errors.HasErrors Then
                For Each feature In context.FeatureSet.GetFeatureList()
                    feature.OnError(arbiter.Errors)
                Next
            End If
        End If
        run.Raise(FeatureSetEngineEventType.End)
    End Sub

    ''' <summary>
    ''' Both passes share this step, so modules see the same ProcessFeatures events whether the
    ''' engine loads or saves.
    ''' </summary>
    Private Shared Sub ProcessFeatures(run As Engine.EngineRun)
        run.Raise(FeatureSetEngineEventType.ProcessFeaturesStart)
        For Each feature In run.Args.Context.FeatureSet.GetFeatureList()
            run.RaiseFeature(FeatureSetEngineEventType.ProcessFeatures, feature)
        Next
        run.Raise(FeatureSetEngineEventType.ProcessFeaturesEnd)
    End Sub

    ''' <summary>
    ''' The group's assembler, made from the type name it keeps; micro editors when none is named.
    ''' </summary>
    Private Shared Function GetAssembler(group As IFeatureGroup) As IEditorAssembler
        Dim assemblerType As Type = Nothing
        ' The catalog looks the type up by name without throwing, so an unknown name falls back to
        ' micro editors just as an empty name does.
        If Not String.IsNullOrEmpty(group.Assembler) Then assemblerType = Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(group.Assembler, False)
        If assemblerType Is Nothing Then Return New MicroEditorAssembler
        ' A found type needs a parameterless constructor and must implement IEditorAssembler;
        ' otherwise Activator or DirectCast throws.
        Return DirectCast(Activator.CreateInstance(assemblerType), IEditorAssembler)
    End Function

End Class

''' <summary>
''' The editor modules that every micro editor passes through as its assembler builds it.
''' </summary>
Public NotInheritable Class EditorModules

    ''' <summary>
    ''' One shared list serves every request, and its order is the order in which modules execute.
    ''' </summary>
    Private Shared ReadOnly _modules As New List(Of IEditorModule)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registers the modules every editor runs through (delegation, then modifiers), once.
    ''' </summary>
    Public Shared Sub RegisterDefaultModules()
        SyncLock _modules
            ' Defaults are added only when the list is empty, so repeated calls add nothing.
            If _modules.Count = 0 Then _modules.AddRange({New DelegationModule, New ModifierModule})
        End SyncLock
    End Sub

    Public Shared Sub ExecuteLoad(args As EditorModuleEventArgs)
        ' Each module is asked again on every call whether it runs; with nothing registered,
        ' nothing happens.
        For Each [module] In _modules
            If [module].AllowModuleExecution(args) Then [module].OnLoad(args)
        Next
    End Sub

    Public Shared Sub ExecuteLoadComplete(args As EditorModuleEventArgs)
        For Each [module] In _modules
            If [module].AllowModuleExecution(args) Then [module].OnLoadComplete(args)
        Next
    End Sub

End Class

End Namespace

Namespace Engine

''' <summary>
''' One pass of the feature set engine: the event arguments and the modules it calls.
''' </summary>
Public Class EngineRun

    ''' <summary>
    ''' Requested is the caller's action and executing is the pass actually running; for Refresh
    ''' they differ (Refresh with Save, then Refresh with Load).
    ''' </summary>
    Public Sub New(context As TargetContext, definition As FeatureSetDefinition, modules As IList(Of Modules.IFeatureSetModule), requested As Modules.FeatureSetEngineAction, executing As Modules.FeatureSetEngineAction, validate As Boolean)
        Me.Definition = definition
        FeatureSetModules = modules
        Args = New Modules.FeatureSetEngineEventArgs(context, requested, executing, validate)
    End Sub

    Public ReadOnly Property Definition As FeatureSetDefinition
    Public ReadOnly Property FeatureSetModules As IList(Of Modules.IFeatureSetModule)
    Public ReadOnly Property Args As Modules.FeatureSetEngineEventArgs

    Public Sub Raise(eventType As Modules.FeatureSetEngineEventType)
        ' EventType is set on the shared Args before any module is asked, so AllowModuleExecution
        ' and the handlers read the current event from Args.
        Args.EventType = eventType
        For Each m In FeatureSetModules
            If Not m.AllowModuleExecution(Args) Then Continue For
            ' Per-feature and per-editor event types have no case here and call nothing; they go
            ' through RaiseFeature and RaiseEditor.
            Select Case eventType
                Case Modules.FeatureSetEngineEventType.Start : m.OnStart(Args)
                Case Modules.FeatureSetEngineEventType.PrepareFeaturesStart : m.OnPrepareFeaturesStart(Args)
                Case Modules.FeatureSetEngineEventType.PrepareFeaturesEnd : m.OnPrepareFeaturesEnd(Args)
                Case Modules.FeatureSetEngineEventType.ProcessFeaturesStart : m.OnProcessFeaturesStart(Args)
                Case Modules.FeatureSetEngineEventType.ProcessFeaturesEnd : m.OnProcessFeaturesEnd(Args)
                Case Modules.FeatureSetEngineEventType.PrepareEditorsStart : m.OnPrepareEditorsStart(Args)
                Case Modules.FeatureSetEngineEventType.PrepareEditorsEnd : m.OnPrepareEditorsEnd(Args)
                Case Modules.FeatureSetEngineEventType.End : m.OnEnd(Args)
            End Select
        Next
    End Sub

    Public Sub RaiseFeature(eventType As Modules.FeatureSetEngineEventType, feature As IFeature)
        Args.EventType = eventType
        ' All modules share one FeatureEventArgs for this feature and event.
        Dim featureArgs As New Modules.FeatureEventArgs(Args, feature)
        For Each m In FeatureSetModules
            If Not m.AllowModuleExecution(Args) Then Continue For
            ' Any event type other than PrepareFeatures goes to OnProcessFeature.
            If eventType = Modules.FeatureSetEngineEventType.PrepareFeatures Then m.OnPrepareFeature(featureArgs) Else m.OnProcessFeature(featureArgs)
        Next
    End Sub

    Public Sub RaiseEditor(details As EditorDetails)
        Args.EventType = Modules.FeatureSetEngineEventType.PrepareEditor
        Dim editorArgs As New Modules.EditorEventArgs(Args, details)
        For Each m In FeatureSetModules
            ' The module filter checks the engine Args, not the editor's own arguments.
            If m.AllowModuleExecution(Args) Then m.OnPrepareEditor(editorArgs)
        Next
    End Sub

End Class

End Namespace
