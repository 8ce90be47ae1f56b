' Holds the Document model together with a feature-set module that sends the engine's end event to
' SavePreviewSettings. A Document is a Component that carries elements, external file names,
' variables, size, styles, scripts and hashes. Several of its properties are marked with
' MapsToAttribute.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports LorroZa.Services.Canvas

Public Class DocumentModule
    Inherits FeatureSetModule

    ''' <summary>
    ''' Runs when the feature-set engine raises its end event and passes the event arguments
    ''' straight through.
    ''' </summary>
    Public Overrides Sub OnEnd(args As FeatureSetEngineEventArgs)
        SavePreviewSettings(args)
    End Sub

    Private Sub SavePreviewSettings(args As FeatureSetEngineEventArgs)


    End Sub

End Class

Public Class Document
    Inherits Component

    ''' <summary>
    ''' Only these three lists are created here. TabIndexes and Script stay Nothing until something
    ''' assigns them.
    ''' </summary>
    Public Sub New()
        Elements = New List(Of Element)
        ExternalFiles = New List(Of String)
        Variables = New List(Of CanvasVariable)
    End Sub

    <MapsToAttribute()>
    Public Property BackgroundColor As String
    Public Property CanvasType As CanvasType
    Public Property Elements As List(Of Element)
    Public Property EntityId As Integer?
    <MapsToAttribute()>
    Public Property ExternalFiles As List(Of String)
    <MapsToAttribute()>
    Public Property InternalScript As String
    <MapsToAttribute()>
    Public Property InternalStyles As String
    ''' <summary>
    ''' Not created by the constructor, and DocumentGeneral.Load reads Script.ScriptId directly, so
    ''' it must be assigned before that feature loads.
    ''' </summary>
    Public Property Script As DocumentScript
    Public Property SessionId As Guid?
    Public Property Variables As List(Of CanvasVariable)
    <MapsToAttribute()>
    Public Property TabIndexes As List(Of Guid)
    <MapsToAttribute()>
    Public Property Width As String
    <MapsToAttribute()>
    Public Property Height As String
    Public Property Hash As String
    Public Property DynamicHash As String

End Class
