' Exposes feature groups, a feature list, initialization data, lookup of a feature by generic or
' runtime type, and removal of a feature.
Imports System
Imports System.Collections.Generic

Public Interface IFeatureSet

  ReadOnly Property Groups() As IList(Of IFeatureGroup)

  Function GetFeatureInitData() As IDictionary(Of String, Object)

  Function GetFeature(Of T)() As T

  Function GetFeature(featureType As System.Type) As Object

  Function GetFeatureList() As IList(Of IFeature)

  Sub DropFeature(feature As IFeature)

End Interface
