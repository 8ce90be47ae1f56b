Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

    ''' <summary>
    ''' A model whose properties canvas variables may bind.
    ''' </summary>
    Public Interface IMapDynamics
        Property Dynamics As DynamicPropertyList
    End Interface

    ''' <summary>
    ''' The editor's value is a length in pixels or a percentage.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class PixelsOrPercent
        Inherits EditorModifier

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__pixelsOrPercent", True)
        End Sub
    End Class

Namespace Editors

    ''' <summary>
    ''' Edits a whole number, between MinValue and MaxValue when they are set.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class IntegerEditor
        Inherits FeatureSets.MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.IntegerEditor"
        End Sub

        Public Property MinValue As Integer
        Public Property MaxValue As Integer
    End Class

End Namespace
