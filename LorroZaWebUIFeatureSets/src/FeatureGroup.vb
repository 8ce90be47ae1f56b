''' <summary>
''' Runtime group of activated features, identified by ID and Name. The three-argument constructor
''' stores only the assembler's type name, so it needs a non-null assembler; the parameterless one
''' leaves every property unset. Features exposes the live list, so removals through it, as
''' FeatureSet.DropFeature does, change the group itself.
''' </summary>
Public Class FeatureGroup
    Implements IFeatureGroup
#Region "Ctor"
    Public Sub New()
    End Sub
    Public Sub New(id As String, name As String, assembler As IEditorAssembler)
        _ID = id
        _Name = name
        _Assembler = assembler.GetType.ToString
    End Sub
#End Region
#Region "Properties"
    Private _features As New List(Of IFeature)
    Public Property Assembler As String Implements IFeatureGroup.Assembler
    Public Property ID As String Implements IFeatureGroup.ID
    Public Property Name As String Implements IFeatureGroup.Name
    Public ReadOnly Property Features As IList(Of IFeature) Implements IFeatureGroup.Features
        Get
            Return _features
        End Get
    End Property
#End Region
#Region "Methods"
    Public Sub AddFeature(item As IFeature) Implements IFeatureGroup.AddFeature
        _features.Add(item)
    End Sub
#End Region
End Class
