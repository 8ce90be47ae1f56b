' Merges the result data of every feature in the context's feature set into one attribute
' dictionary during construction. It also exposes the arbiter's target and output. Target and
' Output are read from the arbiter on each access rather than copied.
Imports System

Public Class TargetResult

  Private _context As TargetContext = Nothing
  Private _attributes As Dictionary(Of String, Object) = Nothing

  Public Sub New(context As TargetContext)
    Me._context = context
    ' Must exist before Process runs, since Process adds into it.
    Me._attributes = New Dictionary(Of String, Object)
    Me.Process(context)
  End Sub

  Protected ReadOnly Property Context() As TargetContext
    Get
      Return Me._context
    End Get
  End Property

  Protected ReadOnly Property Arbiter() As IArbiter
    Get
      Return Me._context.Arbiter
    End Get
  End Property

  Public ReadOnly Property Target() As Object
    Get
      Return Me.Context.Arbiter.Target
    End Get
  End Property

  Public ReadOnly Property Attributes() As Dictionary(Of String, Object)
    Get
      Return Me._attributes
    End Get
  End Property

  Public ReadOnly Property Output() As OutputCollection
    Get
      Return Me.Arbiter.Output
    End Get
  End Property

  Private Sub Process(ByVal context As TargetContext)
    Dim features As IList(Of IFeature) = context.FeatureSet.GetFeatureList()

    For Each feature As IFeature In features
      Dim featureResults As Dictionary(Of String, Object) = feature.GetResultData()
      For Each key As String In featureResults.Keys
        ' Dictionary.Add throws ArgumentException on a repeated key, so keys must be unique across
        ' all features.
        Me.Attributes.Add(key, featureResults(key))
      Next
    Next

  End Sub

End Class
