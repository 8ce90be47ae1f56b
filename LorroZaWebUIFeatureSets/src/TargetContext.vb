''' <summary>
''' One target under edit: its arbiter, the feature set activated for it, the editors built from
''' the features and the messages the features leave for the client.
''' </summary>
Public Class TargetContext

    Public Sub New()
    End Sub

    Public Sub New(arbiter As IArbiter)
        Me.Arbiter = arbiter
    End Sub

    Public Property Arbiter As IArbiter

    Public Property FeatureSet As IFeatureSet

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Editors As New EditorDetailsCollection

    Public ReadOnly Property Messages As New List(Of Message)

    ''' <summary>
    ''' A fresh context on the same arbiter, with no feature set yet.
    ''' </summary>
    Public Function Create() As TargetContext
        Return New TargetContext(Arbiter)
    End Function

End Class

''' <summary>
''' The feature set definitions, by target type, that the registrars fill at start.
''' </summary>
Public Class Configuration

    Private Shared ReadOnly _current As New Configuration
    Private ReadOnly _featureSets As New List(Of FeatureSetDefinition)

    Public Shared ReadOnly Property Current As Configuration
        Get
            Return _current
        End Get
    End Property

    Public Function RegisterFeatureSet(Of T)() As FeatureSetDefinition
        Return RegisterFeatureSet(GetType(T))
    End Function

    Public Function RegisterFeatureSet(Of T)(discriminator As String) As FeatureSetDefinition
        Return RegisterFeatureSet(GetType(T), discriminator)
    End Function

    Public Function RegisterFeatureSet(targetType As Type) As FeatureSetDefinition
        Return RegisterFeatureSet(targetType, Nothing)
    End Function

    Public Function RegisterFeatureSet(targetType As Type, discriminator As String) As FeatureSetDefinition
        SyncLock _featureSets
            Dim definition = GetFeatureSet(targetType, discriminator)
            If definition Is Nothing Then
                definition = New FeatureSetDefinition(targetType, discriminator)
                _featureSets.Add(definition)
            End If
            Return definition
        End SyncLock
    End Function

    ''' <summary>
    ''' The definition registered for the type and discriminator; Nothing when there is none.
    ''' </summary>
    Public Function GetFeatureSet(targetType As Type, Optional discriminator As String = Nothing) As FeatureSetDefinition
        Return _featureSets.FirstOrDefault(Function(d) d.TargetType Is targetType AndAlso String.Equals(d.Discriminator, discriminator))
    End Function

End Class

''' <summary>
''' The base of the models that an editor action is configured from.
''' </summary>
Public MustInherit Class ModelConfiguration
End Class
