Namespace Common

''' <summary>
''' Stores information about Featured classes for the FeaturedObject which owns it.
''' </summary>
Public NotInheritable Class FeatureGroup

#Region "Fields"

    Private _name As String
    Private _features As New List(Of String)
    Private _target As FeatureTarget

#End Region

#Region "Properties"

    Public Property Name As String
        Get
            Return _name
        End Get
        Private Set(value As String)
            _name = value
        End Set
    End Property

    Public ReadOnly Property Features As List(Of String)
        Get
            Return _features
        End Get
    End Property

#End Region

#Region "Methods"

    Friend Sub New(name As String)
        Me.Name = name
    End Sub

    Private Sub New(that As FeatureGroup)
        ' The feature IDs are copied into the clone's own list, so removing IDs from a clone
        ' leaves the master group unchanged.
        Me.Name = that.Name
        Me.Features.AddRange(that.Features)
    End Sub

    Public Function Clone() As FeatureGroup
        Return New FeatureGroup(Me)
    End Function

    Public Function HasFeature(featureId As String) As Boolean
        ' This is an exact, case-sensitive match on the feature ID.
        Return Me.Features.Contains(featureId)
    End Function

#End Region

End Class

Public NotInheritable Class FeatureConfiguration

#Region "Fields"

    Private _target As FeatureTarget
    Private _features As List(Of Feature)
    Private _groups As List(Of FeatureGroup)

#End Region

#Region "Properties"

    Friend Property Target As FeatureTarget
        Get
            Return _target
        End Get
        Private Set(value As FeatureTarget)
            _target = value
        End Set
    End Property

    Public Property Features As List(Of Feature)
        Get
            Return _features
        End Get
        Private Set(value As List(Of Feature))
            _features = value
        End Set
    End Property

    Public Property Groups As List(Of FeatureGroup)
        Get
            Return _groups
        End Get
        Private Set(value As List(Of FeatureGroup))
            _groups = value
        End Set
    End Property

#End Region

#Region "Methods"

    Friend Sub New(target As FeatureTarget)
        Me.Target = target
    End Sub


    Public Function GetFeatureInfo(featureId As String) As FeatureInfo
        Return Me.Target.Features(featureId)
    End Function

    Public Function GetFeatureInfo(featureType As System.Type) As FeatureInfo
        Return Me.Target(featureType)
    End Function

    Friend Sub Populate(obj As FeaturedObject)
        ' Features are built once; later calls, even with another object, keep the first result.
        If Me.Features Is Nothing Then
            Me.InitFeatures(obj)
        End If
    End Sub

    Private Sub InitFeatures(obj As FeaturedObject)
        ' Features follows group order, then each group's feature order. A mapped feature that no
        ' group lists is never added, and one listed by two groups is added twice as the same
        ' instance.
        Dim featureMap = Me.SelectFeatures(obj)
        Me.Features = New List(Of Feature)
        Me.Groups = New List(Of FeatureGroup)

        'build out all groups
        For Each masterGroup In Me.Target.Groups
            'for each group defined for the target, clone the group definition (we want to avoid using the master definitions since we want to remove features that the object is not using)
            Dim groupClone = masterGroup.Clone

            'for each feature included in the original group, remove the feature if it cannot be mapped
            For Each featureId In groupClone.Features.ToList 'loop through a clone of the list to avoid exception
                Dim feature As Feature = Nothing
                If featureMap.TryGetValue(featureId, feature) = True Then
                    'the feature can be mapped to target, so add it to the list
                    Me.Features.Add(feature)
                Else
                    'the feature cannot be mapped, so remove it from the group's list so it will not appear in the group
                    groupClone.Features.Remove(featureId)
                End If
            Next

            'only keep groups that still contain features
            If groupClone.Features.Count > 0 Then
                ' Groups left with no features are dropped, so Groups can be shorter than
                ' Target.Groups.
                Me.Groups.Add(groupClone)
            End If
        Next
    End Sub

    Private Function SelectFeatures(obj As FeaturedObject) As IDictionary(Of String, Feature)
        'get the type of target we need to find features for
        Dim targetType As Type
        ' The live target's runtime type is used when present, so a subclass of the configured
        ' type is matched on its own type.
        If obj.HasTarget = True Then
            targetType = obj.GetTarget.GetType
        Else
            targetType = Me.Target.Type
        End If

        'for each feature known to the FeatureTarget for the input configuration object's target, determine if it can be mapped to this target
        Dim result As New Dictionary(Of String, Feature)
        For Each featureInfo In Me.Target.Features.Values
            If featureInfo.IsTargetSupported(targetType) Then
                ' A feature must be created before MeetsLoadConditions can be asked, so rejected
                ' features are still instantiated.
                Dim featureInstance = featureInfo.CreateFeature(obj)

                If featureInstance.MeetsLoadConditions = True Then
                    ' A repeated FeatureID replaces the earlier instance.
                    result(featureInstance.FeatureID) = featureInstance
                End If

            End If
        Next

        Return result

    End Function

#End Region

End Class

End Namespace
