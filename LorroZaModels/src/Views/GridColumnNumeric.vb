' Right-aligned numeric column that formats through the Format property instead of a template;
' unlike the date column, no default format is substituted.
#Region " Imports "

Imports LorroZa.Core.Queries

#End Region

Namespace Views

    Public Class GridColumnNumeric
        Inherits GridColumnBasic

#Region " Private Methods "

        Private Function GetFormat() As String

            Dim format As String = Nothing

            If QueryColumn.HasFormat Then
                ' Wraps the column format as a composite placeholder, so format n2 becomes {0:n2};
                ' without a format, Format stays Nothing.
                format = "{0:" & QueryColumn.Format & "}"
            End If

            Return format

        End Function

        Private Sub SetStyles()
            Style.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Right
        End Sub

#End Region

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            SetStyles()
            Format = GetFormat()
        End Sub

#End Region

    End Class

End Namespace
