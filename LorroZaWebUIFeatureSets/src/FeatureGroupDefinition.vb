''' <summary>
''' Registration entry for a group: it holds FeatureDefinitions in registration order and an editor
''' assembler, which becomes a new MicroEditorAssembler when none is given. Only the id/name
''' constructors create the feature list, so a group built with the parameterless constructor has no
''' list for Features, RegisterFeature or Activate to use. RegisterFeature does not check for
''' duplicates, and GetFeature returns the first definition whose type equals the argument exactly,
''' or Nothing. Activate builds a FeatureGroup with the same ID, Name and assembler and activates
''' every definition against the one shared target, keeping registration order.
''' </summary>
Public Class FeatureGroupDefinition
#Region "Ctor"
    Public Sub New()
    End Sub
    Public Sub New(id As String, name As String)
        Me.New(id, name, Nothing)
    End Sub
    Public Sub New(id As String, name As String, assembler As IEditorAssembler)
        Me.ID = id
        Me.Name = name
        _features = New List(Of FeatureDefinition)
        _assembler = If(assembler, New MicroEditorAssembler)
    End Sub
    Private _features As List(Of FeatureDefinition) = Nothing
    Private _assembler As IEditorAssembler = Nothing
#End Region

#Region "Properties"
    Public Property ID As String
    Public Property Name As String
    Public ReadOnly Property Features As ObjectModel.ReadOnlyCollection(Of FeatureDefinition)
        Get
            Return _features.AsReadOnly
        End Get
    End Property
    Public ReadOnly Property Assembler As IEditorAssembler
        Get
            Return _assembler
        End Get
    End Property
#End Region
#Region "Methods"
    Public Sub RegisterFeature(Of T)()
        RegisterFeature(GetType(T))
    End Sub
    Public Sub RegisterFeature(featureType As Type)
        Dim definition As New FeatureDefinition(featureType)
        _features.Add(definition)
    End Sub
    Public Function GetFeature(featureType As Type) As FeatureDefinition
        Dim result As FeatureDefinition = Nothing
        For Each feature In Features
            If feature.FeatureType.Equals(featureType) Then
                result = feature
                Exit For
            End If
        Next
        Return result
    End Function
#End Region
#Region "Activation"
    Public Function Activate(target As TargetContext) As FeatureGroup
        Dim result As New FeatureGroup(Me.ID, Me.Name, Me.Assembler)
        For Each definition In Features
            result.Features.Add(definition.Activate(target))
        Next
        Return result
    End Function
#End Region
End Class
