Imports Sydatra.Data.Entities

Namespace Collections

    ''' <summary>
    ''' The base class for 1-M and M-M sequence collections.
    ''' </summary>
    Public MustInherit Class MapCollection(Of RT As MapCollectionItem(Of RT, PT, CT), _
                                               PT As IPersistable(Of Integer), _
                                               CT As IPersistable(Of Integer))
        Implements IEnumerable(Of RT)

        ' Fields

        Private _Items As IDictionary(Of Integer, RT)
        ''' <summary>
        ''' Items is keyed by each child's Id, so a child maps to at most one item. The indexer,
        ''' Remove, Contains and ContainsId all look up by that key, and enumeration yields the
        ''' dictionary's values.
        ''' </summary>
        Protected Property Items() As IDictionary(Of Integer, RT)
            Get
                Return Me._Items
            End Get
            Set(ByVal value As IDictionary(Of Integer, RT))
                Me._Items = value
            End Set
        End Property

        ''' <summary>
        ''' Only the constructor that takes a parent sets this. The parameterless constructor leaves
        ''' it at the type's default.
        ''' </summary>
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

        ''' <summary>
        ''' Returns Nothing when the child has no mapping item.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal child As CT) As RT
            Get
                Dim ret As RT = Nothing
                ' TryGetValue leaves ret at Nothing when no item is stored under child.Id, which
                ' is how a missing mapping returns Nothing. Reading child.Id means child itself
                ' must not be Nothing.
                Me.Items.TryGetValue(child.Id, ret)
                Return ret
            End Get
        End Property

        ' Constructors

        Protected Sub New()
            ' The dictionary is created here, so an empty collection reports Count 0 and lookups
            ' return False or Nothing instead of failing.
            Me.Items = New Dictionary(Of Integer, RT)()
        End Sub

        Protected Sub New(ByVal parent As PT)
            Me.Items = New Dictionary(Of Integer, RT)()
            Me.Parent = parent
        End Sub

        ' Methods

        Public Overridable Function Remove(ByVal child As CT) As Boolean
            ' This delegates to the id overload, so an override of Remove(Integer) also governs
            ' removal by entity.
            Return Me.Remove(child.Id)
        End Function

        ''' <summary>
        ''' Deletes the mapping item, not the child entity. An unknown id returns False and deletes
        ''' nothing.
        ''' </summary>
        Public Overridable Function Remove(ByVal childId As Integer) As Boolean
            Dim retv As RT = Nothing
            If Me.Items.TryGetValue(childId, retv) Then
                ' The entry leaves the dictionary before Delete runs on the item, so the
                ' collection stops listing it from this point on.
                Me.Items.Remove(childId)
                retv.Delete()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overridable Function Contains(ByVal child As CT) As Boolean
            ' Only the Id key is compared. Two distinct child instances with the same Id count as
            ' the same child.
            Return Me.Items.ContainsKey(child.Id)
        End Function

        Public Overridable Function ContainsId(ByVal childId As Integer) As Boolean
            Return Me.Items.ContainsKey(childId)
        End Function

        ' IEnumerable(Of RT) Implementation

        Public Overridable Function GetEnumerator() As IEnumerator(Of RT) Implements IEnumerable(Of RT).GetEnumerator
            ' Return the enumerator
            Return Me.Items.Values.GetEnumerator
        End Function

        ''' <summary>
        ''' The non-generic enumerator calls the overridable generic one, so an override also
        ''' applies when the collection is enumerated as a plain IEnumerable.
        ''' </summary>
        Private Function System_Collections_IEnumerable_GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Return the enumerator
            Return Me.GetEnumerator()
        End Function

    End Class

End Namespace
