' Narrow centered icon column: it is top-aligned with only 4 of top padding, has a blank header,
' uses a width of 25 that replaces the base default, and has a template that calls a client icon
' formatter.
#Region " Imports "

Imports LorroZa.Core.Queries
Imports Sydatra.Client.Environment

#End Region

Namespace Views

    Public Class GridColumnIcon
        Inherits GridColumnBasic

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            Style.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Center
            Style.VerticalAlignment = GridColumnStyle.VerticalAlign.Top
            Style.PaddingBottom = 0
            Style.PaddingTop = 4
            Style.PaddingLeft = 0
            Style.PaddingRight = 0

            Title = "&nbsp;"
            Width = 25
            ' The virtual directory is embedded as a double-quoted string literal, while the id
            ' stays unquoted.
            Template = String.Format("#=PDJS.Shared.UI.Controls.GridColumnFormat.Icon({0}, ""{1}"")#", queryColumn.Id, ClientEnvironment.VirtualDirectory)
        End Sub

#End Region

    End Class

End Namespace
