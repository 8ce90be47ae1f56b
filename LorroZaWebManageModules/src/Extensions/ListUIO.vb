' Defines the UI shape of a selection list and a list type for collections of lists. DecimalPlaces
' is edited only when DataType is Decimal.
Imports System.Collections.Generic
Imports LorroZa.Services.Extensions

Namespace Extensions

    Public NotInheritable Class SelectionListUIO

        Public Property ID As Integer?
        Public Property CustomID As String
        Public Property Name As String
        Public Property Description As String
        Public Property DataType As ListDataType
        Public Property DecimalPlaces As Integer?

    End Class


    Public NotInheritable Class SelectionListCollectionUIO
        Inherits List(Of SelectionListUIO)

    End Class


End Namespace
