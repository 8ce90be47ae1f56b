Namespace Queries
    ''' <summary>
    ''' Represents the collection of filter expressions from a query
	''' </summary>
    Public NotInheritable Class FilterExpressionCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, FilterExpression)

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
