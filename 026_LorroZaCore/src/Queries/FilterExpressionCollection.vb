Namespace Queries

    ''' <summary>
    ''' Append-ordered list of the filters of a query, found by position or by Id. Add refuses
    ''' Nothing and a second filter with the same Id.
    ''' </summary>
    Public NotInheritable Class FilterExpressionCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, FilterExpression)

        ''' <summary>
        ''' Only this assembly creates instances.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Gets the key of the specified filter expression
        ''' </summary>
        ''' <param name="flt">The filter expression</param>
        ''' <returns>The key value</returns>
        ''' <exception cref="System.ArgumentNullException"></exception>
        ''' <remarks></remarks>
        Protected Overrides Function GetKeyForItem(ByVal flt As FilterExpression) As String

            ' KeyedCollection also throws an ArgumentException when an added filter's Id is
            ' already present.
            If flt Is Nothing Then Throw New System.ArgumentNullException("flt")

            ' The filter Id is the key, so Query can bind and render filters by position while
            ' looking them up by id.
            Return flt.Id

        End Function

    End Class

End Namespace
