''' <summary>
''' Base canvas element adding position, size, size limits and right/bottom anchors to Component;
''' the layout properties carry MapsToAttribute, while Errors, IsCreatable and IsDestroyable do not.
''' ElementArbiter copies Errors into its own error list after each validation. New elements are
''' creatable but not destroyable by default.
''' </summary>
Public Class Element
    Inherits Component

    <MapsToAttribute>
    Public Property AnchorBottom() As Integer?
    <MapsToAttribute>
    Public Property AnchorRight() As Integer?


    <MapsToAttribute>
    Public Property X() As Integer
    <MapsToAttribute>
    Public Property Y() As Integer
    <MapsToAttribute>
    Public Property Height() As Integer
    <MapsToAttribute>
    Public Property Width() As Integer

    <MapsToAttribute>
    Public Property MinHeight() As Integer?
    <MapsToAttribute>
    Public Property MaxHeight() As Integer?
    <MapsToAttribute>
    Public Property MinWidth() As Integer?
    <MapsToAttribute>
    Public Property MaxWidth() As Integer?


    Public Property Errors() As New List(Of ElementError)
    Public Property IsCreatable As Boolean = True
    Public Property IsDestroyable As Boolean = False
End Class
