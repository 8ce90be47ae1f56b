' Wraps a list of child entities that belong to one parent entity, giving derived collections
' indexed access, lookup by integer Id and enumeration. Lookups by Id scan the list through
' IndexOfID, and ContainsID and GetItem both build on it. Delete removes the child from the list
' first and asks the child to delete itself only if that removal succeeded, so a child not held
' here is never deleted. Parent is stored for derived classes and is not read by the members
' shown.
Imports Sydatra.Data.Entities

Namespace Collections

    Public MustInherit Class ListCollection(Of PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
        Implements IEnumerable(Of CT)

        ' Fields

        Private _Items As IList(Of CT)
        Protected Property Items() As IList(Of CT)
            Get
                Return Me._Items
            End Get
            Set(ByVal value As IList(Of CT))
                Me._Items = value
            End Set
        End Property

        Private _Parent As PT
        Protected Property Parent() As PT
            Get
                Return Me._Parent
            End Get
            Set(ByVal value As PT)
                Me._Parent = value
            End Set
        End Property

        ' Properties

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Items.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As CT
            Get
                Return Me.Items.Item(index)
            End Get
        End Property

        ' Constructors

        Protected Sub New()
            ' The parameterless constructor leaves Parent at its default, so a derived class using
            ' it must set Parent itself if it needs one.
            Me.Items = New List(Of CT)()
        End Sub

        Protected Sub New(ByVal parent As PT)
            Me.Items = New List(Of CT)()
            Me.Parent = parent
        End Sub

        ' Methods

        Public Function Delete(ByVal child As CT) As Boolean
            ' Remove finds the child through its Equals, and on a miss it returns False, so
            ' child.Delete is not called and the entity is left persisted.
            If Me.Items.Remove(child) Then
                child.Delete()
                Return True
            Else
                Return False
            End If
        End Function

        Public Function Contains(ByVal child As CT) As Boolean
            Return Me.Items.Contains(child)
        End Function

        Public Function ContainsID(ByVal childID As Integer) As Boolean
            Return Me.IndexOfID(childID) <> -1
        End Function

        Public Function IndexOf(ByVal child As CT) As Integer
            Return Me.Items.IndexOf(child)
        End Function

        ''' <summary>
        ''' Linear scan that returns the first position whose Id matches, or -1. With duplicate Ids
        ''' the earlier one wins: Ids [5, 9, 9] and childID 9 give 1.
        ''' </summary>
        Public Function IndexOfID(ByVal childID As Integer) As Integer
            For i As Integer = 0 To Me.Items.Count - 1
                If Me.Items(i).Id = childID Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns Nothing, the default of CT, when no item has the Id, instead of throwing as the
        ''' indexer would.
        ''' </summary>
        Public Function GetItem(ByVal childID As Integer) As CT
            Dim i As Integer = Me.IndexOfID(childID)
            If i >= 0 Then
                Return Me.Item(i)
            Else
                Return Nothing
            End If
        End Function

        ' IEnumerable(Of CT) Implementation

        Private Function System_Collections_Generic_IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of CT) Implements System.Collections.Generic.IEnumerable(Of CT).GetEnumerator
            ' Return the enumerator
            Return Me.Items.GetEnumerator
        End Function

        ''' <summary>
        ''' Non-generic enumeration delegates to the generic one, so both walk the same list.
        ''' </summary>
        Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Return the enumerator
            Return Me.System_Collections_Generic_IEnumerable_GetEnumerator()
        End Function

    End Class

End Namespace
