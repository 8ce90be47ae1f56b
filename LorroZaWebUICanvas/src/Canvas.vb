' Defines the attribute dictionary contract and the Component base class that all canvas
' components share: a private attribute store, an ID, a script and a per-instance dynamics list.
' DocumentGeneral is an editor feature. Its Load copies a Document's size, background colour and
' rule script into editable properties, and its Save writes them back. DocumentArbiter supplies
' that Document either from an instance passed in or, on Load, by fetching a design DTO from the
' canvas service and mapping it with AutoMapper. Mapping gives subclasses helpers that build
' element and DTO maps in both directions.
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers.ResourceStoreTypes
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI
Imports LorroZa.Web.UI.FeatureSets
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Web.Binders
Imports LorroZa.Web.UI.Canvas.Dynamics
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.Canvas.Modifiers

Public Interface IComponentAttributes
    Inherits IReadOnlyDictionary(Of String, Object)

    ''' <summary>
    ''' When defaultValue is omitted it is Nothing, which for a value type T means its default, such
    ''' as 0 for Integer.
    ''' </summary>
    Function GetValue(Of T)(key As String, Optional defaultValue As T = Nothing) As T
    ''' <summary>
    ''' The inherited dictionary view is read-only, so this is the only write member the interface
    ''' offers.
    ''' </summary>
    Sub SetValue(key As String, value As Object)

End Interface

Public Interface IComponent
    Property ComponentID As String
End Interface

Public MustInherit Class Component
    Implements IComponent
    Implements LorroZa.Web.Binders.IModelBound
    Implements IMapDynamics

    ''' <summary>
    ''' Held privately and exposed only as IComponentAttributes, so callers get the read-only
    ''' dictionary plus GetValue and SetValue.
    ''' </summary>
    Private _attributes As New ComponentAttributes
    Public ReadOnly Property Attributes As IComponentAttributes
        Get
            Return _attributes
        End Get
    End Property

    Public Property ComponentName As String
    ''' <summary>
    ''' Uses the runtime type, so a Document instance reports Document's full name rather than
    ''' Component's.
    ''' </summary>
    Public ReadOnly Property Binding As String Implements LorroZa.Web.Binders.IModelBound.Binding
        Get
            Return Me.GetType().FullName
        End Get
    End Property
    Private _componentScript As String
    Public Property ComponentScript As String
        Get
            Return _componentScript
        End Get
        Set(value As String)
            _componentScript = value
        End Set
    End Property

    Private _ID As String
    Public Property ComponentID As String Implements IComponent.ComponentID
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property



    ''' <summary>
    ''' The initializer gives every new component its own empty list, so Dynamics is not Nothing
    ''' unless a caller assigns it.
    ''' </summary>
    Public Property Dynamics As New DynamicPropertyList Implements IMapDynamics.Dynamics

End Class


<ResourceAssignment(GetType(CanvasRx), "Document")>
Public Class DocumentGeneral
    Inherits Feature(Of Document)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    <PixelsOrPercent()>
    <StringEditor()>
    Public Property Width As String
    <PixelsOrPercent()>
    <StringEditor()>
    Public Property Height As String
    <ColorEditor(DefaultId:="veldemex-theme-base-1-back-color")>
    Public Property BackgroundColor As String

    <RuleScriptSelectorEditor("RuleScriptName")>
    Public Property RuleScriptId As Guid?
    Public Property RuleScriptName As String = ""

    ''' <summary>
    ''' RuleScriptName is overwritten only when a script id exists; otherwise it keeps its initial
    ''' "". Target.Script must be set, or reading ScriptId raises NullReferenceException.
    ''' </summary>
    Public Overrides Sub Load()
        Me.Width = Target.Width
        Me.Height = Target.Height
        Me.BackgroundColor = Target.BackgroundColor

        Me.RuleScriptId = Target.Script.ScriptId
        If Target.Script.ScriptId.HasValue Then
            Me.RuleScriptName = Target.Script.ScriptName
        End If
    End Sub

    ''' <summary>
    ''' Writes both script fields every time, so a cleared RuleScriptId is stored together with
    ''' whatever name is currently held.
    ''' </summary>
    Public Overrides Sub Save()
        Target.Width = Width
        Target.Height = Height
        Target.BackgroundColor = BackgroundColor

        Target.Script.ScriptId = RuleScriptId
        Target.Script.ScriptName = RuleScriptName
    End Sub

End Class


Public Class DocumentArbiter
    Inherits FeatureSets.Arbiter
    ''' <summary>
    ''' Each arbiter creates its own service client when it is constructed.
    ''' </summary>
    Private _service As ICanvasService = New CanvasServiceClient

    Public Property ID As String
    ''' <summary>
    ''' Does not pass the Document type to the base constructor, and leaves ID and InnerTarget
    ''' unset.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(id As String)
        MyBase.New(GetType(Document))
        Me.ID = id
    End Sub

    ''' <summary>
    ''' Setting InnerTarget here means Load makes no service call for this arbiter.
    ''' </summary>
    Public Sub New(doc As Document)
        MyBase.New(GetType(Document))
        ID = doc.ComponentID
        InnerTarget = doc
    End Sub

    ''' <summary>
    ''' Fetches only when no target exists yet. ID must parse as a GUID, or Guid.Parse throws; the
    ''' returned Data.Document is then mapped into a Document.
    ''' </summary>
    Public Overrides Sub Load()
        Dim response As ServiceResponse(Of DesignerDTO) = Nothing
        If InnerTarget Is Nothing Then
            response = _service.LoadDesignDocument(Guid.Parse(ID))
            InnerTarget = Mapper.Map(Of Document)(response.Data.Document)
        End If
    End Sub

End Class




Public MustInherit Class Mapping
    Inherits Sydatra.Client.Mapping

    Protected Overrides MustOverride Sub Configure()
    ''' <summary>
    ''' Includes the ElementDTO-to-Element base map so shared members are copied, then runs
    ''' MapFromAttributes after member mapping.
    ''' </summary>
    Protected Function MapDtoToElement(Of TSource As IHasAttributes, TDestination)() As IMappingExpression(Of TSource, TDestination)
        Return MyBase.CreateMap(Of TSource, TDestination).IncludeBase(Of ElementDTO, Element).AfterMap(Of MapFromAttributes(Of TSource, TDestination))
    End Function
    ''' <summary>
    ''' The mirror of MapDtoToElement: it uses the Element-to-ElementDTO base map and fills
    ''' attributes afterwards with MapToAttributes.
    ''' </summary>
    Protected Function MapElementToDto(Of TSource, TDestination As IHasAttributes)() As IMappingExpression(Of TSource, TDestination)
        Return MyBase.CreateMap(Of TSource, TDestination).IncludeBase(Of Element, ElementDTO).AfterMap(Of MapToAttributes(Of TSource, TDestination))
    End Function
End Class
