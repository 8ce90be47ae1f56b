' Builds a grid column by resolving the type named in queryColumn.ColumnClass and calling its
' two-argument constructor, so each column subclass must keep the (viewColumn, queryColumn)
' signature.
Namespace Views

    Public Class GridColumnFactory

#Region " Public Methods "

        Public Shared Function Create(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn) As GridColumn
            Return Activator.CreateInstance(Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(queryColumn.ColumnClass, False), viewColumn, queryColumn)
        End Function

#End Region

    End Class

End Namespace
