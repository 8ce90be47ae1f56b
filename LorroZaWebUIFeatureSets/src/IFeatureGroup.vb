Imports System
Imports System.Collections.Generic

''' <summary>
''' Features are added only through AddFeature, because the Features property cannot be replaced.
''' </summary>
Public Interface IFeatureGroup

  ''' <summary>
  ''' Specifies the full name of the assembly that hosts the <see cref="IEditorAssembler"/>
  ''' that will build the editors for this feature group.
  ''' </summary>
  Property Assembler() As String

  ''' <summary>
  ''' The unique identifier for the group
  ''' </summary>
  Property ID() As String

  ''' <summary>
  ''' The name shared by features in this group.
  ''' </summary>
  Property Name() As String

  ''' <summary>
  ''' Read-only reference; AddFeature is the member for adding entries.
  ''' </summary>
  ReadOnly Property Features() As IList(Of IFeature)

  Sub AddFeature(feature As IFeature)

  End Interface
