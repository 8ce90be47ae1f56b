' Describes a micro editor backed by a client script. It carries the names of the properties that
' supply its text and its default text.
Imports Sydatra.Client.Extensions

Namespace Extensions

    Public Class SelectionListEditor
        Inherits UI.FeatureSets.MicroEditor

        Private _DefaultTextProperty As String
        Private _TextProperty As String

        Public Sub New(textProperty As String, Optional defaultTextProperty As String = Nothing)
            ' Both names are stored camel-cased. A default name that is not given stays Nothing
            ' and is not converted.
            If defaultTextProperty IsNot Nothing Then Me.DefaultTextProperty = defaultTextProperty.CamelCase
            Me.TextProperty = textProperty.CamelCase
            ' Names the client-side component that renders this editor.
            Script = "PDJS.Shared.Features.Editors.SelectionListEditor"
        End Sub


        Public Property DefaultTextProperty As String
            Get
                Return _DefaultTextProperty
            End Get
            Set(value As String)
                _DefaultTextProperty = value
            End Set
        End Property

        Public Property TextProperty As String
            Get
                Return _TextProperty
            End Get
            Set(value As String)
                _TextProperty = value
            End Set
        End Property

    End Class

End Namespace
