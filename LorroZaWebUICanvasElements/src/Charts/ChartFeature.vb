' Defines the styling model for chart axes, with default values. AxisStyle groups labels, axis
' line, title and major and minor grid lines, each created up front so none is Nothing on a new
' instance. ValueAxisStyle adds a value range and a stacking flag.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.Queries
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Queries
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Charts

    Public MustInherit Class AxisStyle

        ''' <summary>
        ''' Color properties in every nested group have no default and stay Nothing unless set. Font
        ''' sizes are strings that carry their unit, as in 12px.
        ''' </summary>
        Public Property Labels As New AxisLabel
        Public Property Line As New AxisLine
        Public Property Title As New AxisTitle
        Public Property MajorGridLines As New AxisMajorGridLines
        Public Property MinorGridLines As New AxisMinorGridLines

        Class AxisLabel
            Public Property Visible As Boolean = True
            Public Property Color As String
            Public Property FontSize As String = "12px"
            Public Property FontName As String = "Arial"
            Public Property Rotation As Integer = 0
        End Class

        Class AxisLine
            Public Property Color As String
            Public Property Width As Integer = 1
        End Class

        Class AxisTitle
            Public Property Color As String
            Public Property FontName As String = "Arial"
            Public Property FontSize As String = "12px"
            Public Property Position As String = "center"
            Public Property Rotation As Integer = 0
            Public Property Text As String = Nothing
            Public Property Visible As Boolean = True
        End Class

        Class AxisMajorGridLines
            Public Property Color As String
            Public Property DashType As String = "solid"
            Public Property TickMarks As Boolean = True
            Public Property Visible As Boolean = True
        End Class

        ''' <summary>
        ''' This has the same shape as the major grid lines but is hidden by default, so a new axis
        ''' shows only major lines.
        ''' </summary>
        Class AxisMinorGridLines
            Public Property Color As String
            Public Property DashType As String = "solid"
            Public Property TickMarks As Boolean = True
            Public Property Visible As Boolean = False
        End Class

    End Class


    Public Class ValueAxisStyle
        Inherits AxisStyle
        ''' <summary>
        ''' These are nullable, so Nothing means no bound is stored, which is distinct from a bound
        ''' of 0.
        ''' </summary>
        Public Property Max As Decimal?
        Public Property Min As Decimal?
        Public Property Stack As Boolean = False
    End Class

End Namespace
