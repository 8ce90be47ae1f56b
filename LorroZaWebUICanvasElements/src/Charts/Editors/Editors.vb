Imports LorroZa.Web.UI.FeatureSets

Namespace Charts.Editors

    ''' <summary>
    ''' The editors of a chart's values; the chart client's own editor script edits each.
    ''' </summary>
    Public MustInherit Class DataVizEditor
        Inherits MicroEditor

        ''' <summary>
        ''' Each subclass passes only its own name, which is added to the shared DataViz prefix. For
        ''' example, "FontSizeEditor" gives PDJS.Shared.Features.Editors.DataViz.FontSizeEditor. The
        ''' name is not checked, so an empty one leaves a script name that ends in a dot.
        ''' </summary>
        Protected Sub New(name As String)
            Script = "PDJS.Shared.Features.Editors.DataViz." & name
        End Sub

        ''' <summary>
        ''' Order defaults to 0. Each subclass is an attribute, so Order can be given per property
        ''' as a named argument where the attribute is applied.
        ''' </summary>
        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' Every subclass declares its own AttributeUsage with AllowMultiple False, so a property
    ''' carries at most one editor of each kind. The subclasses differ only in the script name they
    ''' pass to the base constructor.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizFontNameEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("FontNameEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizFontSizeEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("FontSizeEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizBorderWidthEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("BorderWidthEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizDashTypeEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("DashTypeEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizHAlignEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("HAlignEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizVAlignEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("VAlignEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizRotationEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("RotationEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizPositionEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("PositionEditor")
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DataVizVPositionEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("VPositionEditor")
        End Sub
    End Class

    ''' <summary>
    ''' SeriesTypeEditor and SortDirectionEditor lack the DataViz prefix in their class names. They
    ''' still load their scripts from the DataViz namespace, because the base constructor adds that
    ''' prefix.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class SeriesTypeEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("SeriesTypeEditor")
        End Sub
    End Class

    ''' <summary>
    ''' CategoryFieldFeature puts this editor on its SortDirection text property, which holds "asc"
    ''' or "desc".
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class SortDirectionEditor
        Inherits DataVizEditor
        Public Sub New()
            MyBase.New("SortDirectionEditor")
        End Sub
    End Class

End Namespace
