' Concrete column with only the base defaults; the date, icon, monospace and numeric columns build
' on it.
Namespace Views

    Public Class GridColumnBasic
        Inherits GridColumn

#Region " Public Methods "

        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)
            MyBase.New(viewColumn, queryColumn)

            'Nothing to see here
        End Sub

#End Region

    End Class

End Namespace
