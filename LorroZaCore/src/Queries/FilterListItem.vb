' Immutable name and value pair: the Friend constructor sets both strings once, so only code in
' the same assembly creates items, and the read-only properties return them unchanged.
Namespace Queries

    Public NotInheritable Class FilterListItem
        Private _Name As String
        Private _Value As String

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return _Value
            End Get
        End Property

        Friend Sub New(name As String, value As String)
            Me._Name = name
            Me._Value = value
        End Sub

    End Class

End Namespace
