' Defines the UI shape of one selection-list item and a list type for collections of items. Each
' item holds its parent ListID and a nullable ID, which the item arbiter sets after an add.
Imports System.Collections.Generic
Imports LorroZa.Services.Extensions

Namespace Extensions

    Public NotInheritable Class SelectionListItemUIO

        Public Property ID As Integer?
        Public Property ListID As Integer
        Public Property ItemID As Integer
        Public Property CustomID As String
        Public Property Icon As String
        Public Property Label As String
        Public Property Value As String
        Public Property IsDisabled As Boolean

    End Class


    Public NotInheritable Class ListItemCollectionUIO
        Inherits List(Of SelectionListItemUIO)

    End Class


End Namespace
