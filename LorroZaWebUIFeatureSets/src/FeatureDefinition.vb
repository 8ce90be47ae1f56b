''' <summary>
''' A lightweight class intended to be used as a registration entry for a Feature
''' </summary>
Public Class FeatureDefinition
    Sub New(featureType As Type)
        _featureType = featureType
    End Sub
    Private _featureType As Type = Nothing
    Public ReadOnly Property FeatureType As Type
        Get
            Return _featureType
        End Get
    End Property
    ''' <summary>
    ''' The feature type needs a public constructor taking a TargetContext, or CreateInstance
    ''' throws MissingMethodException.
    ''' </summary>
    Public Function Activate(target As TargetContext) As IFeature
        Return Activator.CreateInstance(FeatureType, target)
    End Function
End Class
