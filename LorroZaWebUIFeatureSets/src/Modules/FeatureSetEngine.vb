' Gives feature set modules a base whose stage hooks are all empty overridables and whose default
' is to run, so a subclass overrides only the stages it needs. FeatureSetEngineEventArgs carries
' the state the engine hands to those hooks: requested and executing actions, the target context,
' a snapshot of the target taken at construction, the live target, shared attributes, and the
' loaded and validate flags.
Imports LorroZa.Web.UI.FeatureSets.Engine

Namespace Modules
Public Class FeatureSetModule
    Implements IFeatureSetModule

    Public Sub New()
    End Sub

    Public Overridable Sub OnStart(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnStart
    End Sub

    Public Overridable Sub OnPrepareFeaturesStart(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnPrepareFeaturesStart
    End Sub

    Public Overridable Sub OnPrepareFeature(args As FeatureEventArgs) Implements IFeatureSetModule.OnPrepareFeature
    End Sub

    Public Overridable Sub OnPrepareFeaturesEnd(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnPrepareFeaturesEnd
    End Sub

    Public Overridable Sub OnProcessFeaturesStart(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnProcessFeaturesStart
    End Sub

    Public Overridable Sub OnProcessFeature(args As FeatureEventArgs) Implements IFeatureSetModule.OnProcessFeature
    End Sub

    Public Overridable Sub OnProcessFeaturesEnd(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnProcessFeaturesEnd
    End Sub

    Public Overridable Sub OnPrepareEditorsStart(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnPrepareEditorsStart
    End Sub

    Public Overridable Sub OnPrepareEditor(args As EditorEventArgs) Implements IFeatureSetModule.OnPrepareEditor
    End Sub

    Public Overridable Sub OnPrepareEditorsEnd(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnPrepareEditorsEnd
    End Sub

    Public Overridable Sub OnEnd(args As FeatureSetEngineEventArgs) Implements IFeatureSetModule.OnEnd
    End Sub

    ''' <summary>
    ''' Modules run by default here, unlike EditorModule, whose default is False.
    ''' </summary>
    Public Overridable Function AllowModuleExecution(args As FeatureSetEngineEventArgs) As Boolean Implements IFeatureSetModule.AllowModuleExecution
        Return True
    End Function

End Class

Public Class FeatureSetEngineEventArgs

    Private _requestedAction As FeatureSetEngineAction = FeatureSetEngineAction.Load
    Private _executingAction As FeatureSetEngineAction = FeatureSetEngineAction.Load

    Private _context As TargetContext = Nothing

    Private _targetStates As TargetStates = Nothing
    Private _originalTarget As Object = Nothing
    Private _currentTarget As Object = Nothing
    ''' <summary>
    ''' The copy constructor shares this dictionary by reference, so entries one holder adds are
    ''' visible through the other.
    ''' </summary>
    Private _attributes As New Dictionary(Of String, Object)

    Private _featuresLoaded As Boolean
    Private _shouldValidate As Boolean

    ''' <summary>
    ''' Copies field values from another instance. Original and Current point to the same objects as
    ''' in the source, and no new snapshot of the target is taken.
    ''' </summary>
    Public Sub New(args As FeatureSetEngineEventArgs)

        _attributes = args.Attributes
        _requestedAction = args.RequestedAction
        _executingAction = args.ExecutingAction
        _context = args.Context
        _originalTarget = args.Original
        _currentTarget = args.Current
        _featuresLoaded = args.FeaturesLoaded
        _shouldValidate = args.ShouldValidate

    End Sub

    Public Sub New(context As TargetContext, requestedAction As FeatureSetEngineAction, executingAction As FeatureSetEngineAction, shouldValidate As Boolean)

        _executingAction = executingAction
        _requestedAction = requestedAction

        _context = context
        ' Original is a deep copy made by a JSON round trip of the arbiter's target, so later
        ' changes to Current leave it untouched. _context must be assigned first because
        ' CloneTarget reads it.
        _originalTarget = CloneTarget()
        _currentTarget = context.Arbiter.Target
        _shouldValidate = shouldValidate

    End Sub

    ''' <summary>
    ''' Used by Clone and routed through the public constructor, so a clone gets a fresh snapshot
    ''' and an empty Attributes dictionary, and FeaturesLoaded is back to False.
    ''' </summary>
    Private Sub New(args As FeatureSetEngineEventArgs, executingAction As FeatureSetEngineAction)
        Me.New(args.Context, args.RequestedAction, executingAction, args.ShouldValidate)
    End Sub

    Public ReadOnly Property Attributes As Dictionary(Of String, Object)
        Get
            Return _attributes
        End Get
    End Property

    Public ReadOnly Property Context As TargetContext
        Get
            Return _context
        End Get
    End Property

    Public ReadOnly Property Original As Object
        Get
            Return _originalTarget
        End Get
    End Property

    Public Property Current As Object
        Get
            Return _currentTarget
        End Get
        Set(value As Object)
            _currentTarget = value
        End Set
    End Property

    ''' <summary>
    ''' Neither constructor sets EventType, so copies and clones start with its default value.
    ''' </summary>
    Public Property EventType As FeatureSetEngineEventType

    Public ReadOnly Property RequestedAction As FeatureSetEngineAction
        Get
            Return _requestedAction
        End Get
    End Property

    Public ReadOnly Property ExecutingAction As FeatureSetEngineAction
        Get
            Return _executingAction
        End Get
    End Property

    Public Property FeaturesLoaded As Boolean
        Get
            Return _featuresLoaded
        End Get
        Set(value As Boolean)
            ' The setter stores the assigned value.
            _featuresLoaded = value
        End Set
    End Property

    Public ReadOnly Property ShouldValidate As Boolean
        Get
            Return _shouldValidate
        End Get
    End Property

    Public Function Clone(executingAction As FeatureSetEngineAction) As FeatureSetEngineEventArgs
        Return New FeatureSetEngineEventArgs(Me, executingAction)
    End Function

    Public Sub SwitchContext()
        ' Replaces the context with whatever Context.Create returns. Original and Current still
        ' refer to objects taken from the earlier context.
        _context = Context.Create()
    End Sub

    Private Function CloneTarget() As Object
        Dim serialized As String = Sydatra.Client.Serialization.JsonNet.Encode(Context.Arbiter.Target)
        Return Sydatra.Client.Serialization.JsonNet.Decode(serialized, Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(Context.Arbiter.TargetType, False))
    End Function

End Class
End Namespace
