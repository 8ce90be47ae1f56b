' Right-aligned column whose template passes the field to a client-side bytes-to-units formatter.
Namespace Views

    Public Class GridColumnDataUnit
        Inherits GridColumn

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            Style.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Right
            ' The id goes in unquoted, so for id Size the template reads BytesToUnits(Size).
            Template = String.Format("#= PDJS.Shared.UI.Controls.GridColumnFormat.BytesToUnits({0}) #", queryColumn.Id)
        End Sub

#End Region

    End Class

End Namespace
