' Gives a feature that targets a document a table of dynamic maps. AddDynamicMap turns a
' member-access lambda into a path and stores it under an id. SaveDynamics later writes each
' stored path, with its context id, into the target's own Dynamics. Only maps added before
' SaveDynamics runs are written.
Imports System.Linq.Expressions
Imports Sydatra.Client
Imports LorroZa.Web.UI.Canvas.Dynamics
Imports LorroZa.Web.UI.FeatureSets
Imports System.Web.Mvc

Public Class DocumentFeatureBase(Of TDocument As Document)

    Inherits Feature(Of TDocument)
    Implements IDynamicFeature

    ''' <summary>
    ''' Keyed by the id passed to AddDynamicMap, which is the only code here that fills it;
    ''' SaveDynamics reads it.
    ''' </summary>
    Public ReadOnly Property Dynamics As New DynamicMapsToFeature Implements IDynamicFeature.Dynamics

    Sub New(ByVal context As FeatureSets.TargetContext)
        MyBase.New(context)
    End Sub

    Public Overridable Sub InitDynamics() Implements IDynamicFeature.InitDynamics
    End Sub

    Public Overridable Sub LoadDynamics() Implements IDynamicFeature.LoadDynamics
    End Sub

    ''' <summary>
    ''' Sets Target.Dynamics(path) to the map's ContextId for each entry. If two ids share a path,
    ''' the entry enumerated last wins. Maps from AddDynamicMap carry a Nothing context id unless it
    ''' is set later.
    ''' </summary>
    Public Overridable Sub SaveDynamics() Implements IDynamicFeature.SaveDynamics
        For Each key In Dynamics.Keys
            Dim dynamic = Dynamics(key)
            Me.Target.Dynamics(dynamic.Path) = dynamic.ContextId
        Next
    End Sub

    Public Overridable Sub [AddDynamicMap](Of TElementType As Element, TType As IConvertible)(id As String, exp As Expression(Of Func(Of TElementType, TType))) Implements IDynamicFeature.AddDynamicMap
        ' For x => x.Style.Color this gives "Style.Color". A null result skips the block and
        ' leaves the table unchanged.
        Dim expText = ExpressionHelper.GetExpressionText(exp)
        Dim splitText As String() = Nothing

        If Not expText Is Nothing Then
            splitText = expText.Split(".".ToCharArray)
            For i = 0 To splitText.Length - 1
                splitText(i) = splitText(i).CamelCase
            Next
            ' Segments are joined again with dots here. Reusing an id replaces its earlier map.
            expText = String.Join(".", splitText)
            Me.Dynamics(id) = New DynamicMap(expText, Nothing)
        End If
    End Sub

End Class
