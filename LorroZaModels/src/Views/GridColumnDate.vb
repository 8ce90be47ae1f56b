' Right-aligned date column that renders through a client-side date formatter, passing the query
' column's format, or g when it has none.
Namespace Views

    Public Class GridColumnDate
        Inherits GridColumnBasic

#Region " Private Methods "

        Private Function GetFormat() As String

            Dim format As String = "g"

            If QueryColumn.HasFormat Then
                format = QueryColumn.Format
            End If

            Return format

        End Function

        Private Sub SetTemplate()
            ' Needs QueryColumn, so it can run only after the base constructor has set it; for id
            ' Created with no format the call reads Date(Created, 'g').
            Template = String.Format("#= PDJS.Shared.UI.Controls.GridColumnFormat.Date({0}, '{1}') #", QueryColumn.Id, GetFormat)
        End Sub

        Private Sub SetStyles()
            Style.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Right
        End Sub

#End Region

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            SetStyles()
            SetTemplate()
        End Sub

#End Region

    End Class

End Namespace
