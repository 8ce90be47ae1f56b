' Left-aligned column that sets a CSS font-family list ending in the generic monospace family,
' leaving template and format at the base defaults.
Namespace Views

    Public Class GridColumnMonospaceFont
        Inherits GridColumnBasic

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            Style.FontFamily = "Lucida Console, Monaco, monospace"
            Style.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Left
        End Sub

#End Region

    End Class

End Namespace
