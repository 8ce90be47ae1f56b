' Holds one entry of a selection list as shown to a form: ID, icon and label.
#Region " Imports "

Imports LorroZa.Core.Queries

#End Region

Namespace Forms

    Public NotInheritable Class ListItem

#Region " Properties "

        Public Property ID As Integer

        Public Property Icon As String

        Public Property Label As String

#End Region

    End Class

End Namespace
