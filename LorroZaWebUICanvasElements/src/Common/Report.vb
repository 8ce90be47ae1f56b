' Defines the Report canvas element and its toolbox entry. The element is a cached element that
' names a report by a nullable id or by name, together with a scope and an optional entity id. It
' also carries action-menu, information-bar and border settings, data, and a dictionary of report
' values. The toolbox entry appears only on the five listed canvas types.
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Common

Namespace Common

  Public Class Report
    Inherits CachedElement

    ''' <summary>
    ''' ReportId and EntityId are nullable, so an unset id has HasValue False instead of holding 0.
    ''' </summary>
    Public Property ReportId As Integer?
    Public Property ReportName As String = Nothing

    Public Property Scope As ReportScope
    Public Property EntityId As Integer?

    <MapsToAttribute>
    Public Property ActionMenuVisible As Boolean

    <MapsToAttribute>
    Public Property ActionMenuRefresh As Boolean

    <MapsToAttribute>
    Public Property ActionMenuPrint As Boolean

    <MapsToAttribute>
    Public Property ActionMenuOpen As Boolean

    <MapsToAttribute>
    Public Property InformationBarVisible As Boolean

    <MapsToAttribute>
    Public Property InformationBarRefresh As Boolean

    <MapsToAttribute>
    Public Property BorderColor As String

    <MapsToAttribute>
    Public Property BorderStyle As String = "none"

    ''' <summary>
    ''' BorderWidth is an Integer, unlike the string widths used on Markup. It defaults to 1, with
    ''' the border style "none".
    ''' </summary>
    <MapsToAttribute>
    Public Property BorderWidth As Integer = 1

    ''' <summary>
    ''' Only the size (200 by 100) and the component names are set here. The Boolean flags start as
    ''' False and Values starts as Nothing.
    ''' </summary>
    Public Sub New()
      Width = 200
      Height = 100

      Me.ComponentName = "Report"
      Me.ComponentScript = "PDJS.Canvas.Core.Common.Report"
    End Sub

    Public Property Data As String
    Public Property Values As Dictionary(Of String, ReportValueDTO)

    Public Property UseTheme As Boolean


  End Class

  <Design.RestrictToCanvasTypes(CanvasType.Empty, CanvasType.Dash, CanvasType.Prop, CanvasType.View, CanvasType.Form)>
  Public Class ToolBoxReport
    Inherits Design.ToolBoxElementValidated(Of Report)

    Public Sub New()
      MyBase.New("Report", "document_text.png", "Common")
    End Sub
  End Class

End Namespace
