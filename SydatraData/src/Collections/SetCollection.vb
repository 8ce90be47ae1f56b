' Holds a parent entity's children in a HashSet, so a child equal to one already held is not
' stored twice and insertion order is not kept. Delete removes the child from the set before
' telling it to delete itself, and calls the child only if it was present. Both the generic and
' non-generic enumerators come from the Friend GetEnumerator over the current set.
Imports Sydatra.Data.Entities

Namespace Collections

    Public MustInherit Class SetCollection(Of PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
        Implements IEnumerable(Of CT)

        ' Fields

        Private _Items As ISet(Of CT)
        ''' <summary>
        ''' Derived classes can replace the set through this setter. Count, Contains, Delete and
        ''' enumeration all read whichever set is current.
        ''' </summary>
        Protected Property Items() As ISet(Of CT)
            Get
                Return Me._Items
            End Get
            Set(ByVal value As ISet(Of CT))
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

        ' Constructors

        Protected Sub New()
            Me.Items = New HashSet(Of CT)()
        End Sub

        Protected Sub New(ByVal parent As PT)
            Me.Items = New HashSet(Of CT)()
            Me.Parent = parent
        End Sub

        ' Methods

        Public Function Contains(ByVal child As CT) As Boolean
            Return Me.Items.Contains(child)
        End Function

        ''' <summary>
        ''' HashSet.Remove locates the child through its GetHashCode and Equals. An entity whose
        ''' hash changed after it was added may not be found, and it is then neither removed nor
        ''' deleted.
        ''' </summary>
        Public Overridable Function Delete(ByVal child As CT) As Boolean
            If Me.Items.Remove(child) Then
                child.Delete()
                Return True
            Else
                Return False
            End If
        End Function

        Friend Function GetEnumerator() As IEnumerator(Of CT)
            Return Me.Items.GetEnumerator()
        End Function

        ' IEnumerable(Of CT) Implementation

        Private Function System_Collections_Generic_IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of CT) Implements System.Collections.Generic.IEnumerable(Of CT).GetEnumerator
            ' Return the enumerator
            Return Me.GetEnumerator()
        End Function

        ''' <summary>
        ''' Non-generic enumeration returns the same enumerator over the set.
        ''' </summary>
        Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Return the enumerator
            Return Me.GetEnumerator
        End Function

    End Class

End Namespace
