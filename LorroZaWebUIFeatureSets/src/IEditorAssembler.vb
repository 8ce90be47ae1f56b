''' <summary>
''' Builds the collection of editor details for a given feature.
''' </summary>
Public Interface IEditorAssembler

  Function GetEditors(feature As IFeature) As EditorDetailsCollection
End Interface
