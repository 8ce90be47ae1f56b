' Extends a chart field with legend options: text shown for null values and a sort order that
' defaults to ascending.
Imports System.Xml.Serialization
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors

Namespace Charts

    Public Class LegendField
        Inherits Field

#Region " Public Properties "

        Public Property NullValue As String

        Public Property SortAscending As Boolean = True

#End Region

    End Class

End Namespace
