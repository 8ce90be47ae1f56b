Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Interface IFeature

  Sub Commit()
  Sub Load()
  Sub Save()
  Sub Unload()
  Sub RegisterFlexHandlers()
  ReadOnly Property Flex() As Flex

  Sub OnError(errors As IErrorCodeCollection)
  ''' <summary>
  ''' Takes a dictionary keyed by string.
  ''' </summary>
  Sub SetInitializationData(data As Dictionary(Of String, Object))
  ''' <summary>
  ''' TargetResult merges these entries into one dictionary with Add. Keys must not repeat across
  ''' features, and the result must not be Nothing.
  ''' </summary>
  Function GetResultData() As Dictionary(Of String, Object)

  ''' <summary>
  ''' Returns true if the feature should be loaded, false otherwise.
  ''' </summary>
  ''' <returns>Whether the feature can be loaded.</returns>
  Function MeetsLoadConditions() As Boolean

  ''' <summary>
  ''' Indicates whether a feature can be used in the context of the feature set it was registered from.
  ''' </summary>
  Function RequiresClean() As Boolean

  ''' <summary>
  ''' Returns the state path to this feature
  ''' </summary>
  Function GetFeaturePath(Optional ByVal propertyName As String = Nothing) As String

End Interface
