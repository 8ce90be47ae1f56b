Imports Sydatra.Data.Entities

Namespace Collections

    ''' <summary>
    ''' The class to implement for each M-M mapping item (or optional 1-M items) for the MapCollection.
    ''' First class: the class of the mapping item to implement
    ''' Second class: the parent class
    ''' Third class: the child class (optional for optional 1-M items)
    ''' </summary>
    Public MustInherit Class MapCollectionItem(Of RT As AuditInfoBase(Of RT, Integer), _
                                               PT As IPersistable(Of Integer), _
                                               CT As IPersistable(Of Integer))
        Inherits AuditInfoBase(Of RT, Integer)

#Region " Fields and Properties "

        Private _parent As PT
        ''' <summary>
        ''' The parent of the mapping
        ''' </summary>
        Public Overridable Property Parent() As PT
            Get
                Return Me._parent
            End Get
            Protected Set(ByVal value As PT)
                Me._parent = value
            End Set
        End Property

        Private _child As CT
        ''' <summary>
        ''' The child of the mapping (if exists)
        ''' </summary>
        Public Overridable Property Child() As CT
            Get
                ' May be Nothing for optional one-to-many items.
                Return Me._child
            End Get
            Protected Set(ByVal value As CT)
                Me._child = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Parameterless constructor for NHibernate, which builds entities before filling their
        ''' properties.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Parent and Child have protected setters, so this constructor or a subclass is the only
        ''' place to set them.
        ''' </summary>
        Protected Sub New(ByVal parent As PT, ByVal child As CT)
            Me.Parent = parent
            Me.Child = child
        End Sub

#End Region

    End Class

End Namespace
