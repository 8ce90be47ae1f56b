' Registration root for one target type, optionally narrowed by a discriminator string: it owns
' ordered group definitions plus a modules list, and Activate turns it into a runtime FeatureSet
' for a TargetContext. Groups are added only through RegisterGroup, since the Groups property
' hands out a read-only view, while Modules exposes the mutable list itself. The probes look a
' feature type up across groups in registration order.
Imports LorroZa.Web.UI.FeatureSets.Modules
Public Class FeatureSetDefinition
#Region "Ctor"
    Public Sub New(targetType As Type)
        Me.New(targetType, Nothing)
    End Sub
    Public Sub New(targetType As Type, discriminator As String)
        _targetType = targetType
        _discriminator = discriminator
        _featureSetGroups = New List(Of FeatureGroupDefinition)
        _featureSetModules = New List(Of IFeatureSetModule)
    End Sub
    Private _featureSetModules As List(Of IFeatureSetModule) = Nothing
    Private _featureSetGroups As List(Of FeatureGroupDefinition) = Nothing
#End Region
#Region "Properties"
    Public ReadOnly Property Modules As IList(Of IFeatureSetModule)
        Get
            Return _featureSetModules
        End Get
    End Property
    Public ReadOnly Property Groups As ObjectModel.ReadOnlyCollection(Of FeatureGroupDefinition)
        Get
            Return _featureSetGroups.AsReadOnly()
        End Get
    End Property
    Public ReadOnly Property TargetType As Type
        Get
            Return _targetType
        End Get
    End Property
    Private _targetType As Type
    Public ReadOnly Property Discriminator As String
        Get
            Return _discriminator
        End Get
    End Property
    Private _discriminator As String
    Public Property Controller As String
#End Region
#Region "Methods"
    Public Function RegisterGroup(id As String, name As String) As FeatureGroupDefinition
        Return RegisterGroup(id, name, Nothing)
    End Function
    ''' <summary>
    ''' Adds the new group and returns it, letting the caller register features on it; a Nothing
    ''' assembler becomes a MicroEditorAssembler inside the group, and duplicate IDs are not
    ''' rejected.
    ''' </summary>
    Public Function RegisterGroup(id As String, name As String, assembler As IEditorAssembler) As FeatureGroupDefinition
        Dim fsg As New FeatureGroupDefinition(id, name, assembler)
        _featureSetGroups.Add(fsg)
        Return fsg
    End Function
#End Region
#Region "Activation"
    ''' <summary>
    ''' Copies Controller and activates every group definition against the same target, in order;
    ''' Modules and Discriminator are not carried over to the FeatureSet.
    ''' </summary>
    Public Function Activate(target As TargetContext) As FeatureSet
        Dim result As New FeatureSet
        result.Controller = Controller
        For Each definition In Groups
            result.Groups.Add(definition.Activate(target))
        Next
        Return result
    End Function
#End Region
#Region "Probes"
    ''' <summary>
    ''' Returns the first group holding a definition of exactly this type, or Nothing; a type
    ''' registered in two groups resolves to the earlier group.
    ''' </summary>
    Public Function GetGroupDefinition(featureType As Type) As FeatureGroupDefinition
        Dim result As FeatureGroupDefinition = Nothing
        For Each group In Groups
            If GetFeatureDefinition(group, featureType) IsNot Nothing Then
                result = group
                Exit For
            End If
        Next
        Return result
    End Function
    Public Function GetFeatureDefinition(featureType As Type) As FeatureDefinition
        Dim result As FeatureDefinition = Nothing
        Dim group = GetGroupDefinition(featureType)
        If group IsNot Nothing Then
            result = GetFeatureDefinition(group, featureType)
        End If
        Return result
    End Function
    Private Function GetFeatureDefinition(group As FeatureGroupDefinition, featureType As Type) As FeatureDefinition
        Dim result As FeatureDefinition = Nothing
        For Each feature In group.Features
            If featureType.Equals(feature.FeatureType) Then
                result = feature
                Exit For
            End If
        Next
        Return result
    End Function
#End Region

End Class
