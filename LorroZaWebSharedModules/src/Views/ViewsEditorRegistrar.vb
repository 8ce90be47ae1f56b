' Defines plain data holders for the Views editor. ViewAnchorsUIO carries entity-type and
' document-type anchors together with two permission flags, a view-state id and a linked-view
' count. SearchResult pairs a count with a list of string-keyed dictionary rows. ViewCollectionUIO
' is a sealed list of ViewUIO. None of these types holds logic beyond storing values.
Namespace Views

    Public Class ViewAnchorsUIO

        ''' <summary>
        ''' Entity-type anchors are nested, an outer list of inner anchor lists; it starts empty, so
        ''' items can be added without a null check until the setter replaces it.
        ''' </summary>
        Private _EntityTypeAnchors As New List(Of List(Of ViewEntityTypeAnchorUIO))
        Public Property EntityTypeAnchors As List(Of List(Of ViewEntityTypeAnchorUIO))
            Get
                Return _EntityTypeAnchors
            End Get
            Set(value As List(Of List(Of ViewEntityTypeAnchorUIO)))
                _EntityTypeAnchors = value
            End Set
        End Property

        ''' <summary>
        ''' Document-type anchors form a flat list, unlike the nested entity-type anchors.
        ''' </summary>
        Private _DocumentTypeAnchors As New List(Of ViewDocumentTypeAnchorUIO)
        Public Property DocumentTypeAnchors As List(Of ViewDocumentTypeAnchorUIO)
            Get
                Return _DocumentTypeAnchors
            End Get
            Set(value As List(Of ViewDocumentTypeAnchorUIO))
                _DocumentTypeAnchors = value
            End Set
        End Property

        Private _ViewStateId As String
        Public Property ViewStateId As String
            Get
                Return _ViewStateId
            End Get
            Set(value As String)
                _ViewStateId = value
            End Set
        End Property

        ''' <summary>
        ''' The two Allow flags are independent of each other, and nothing here ties them to whether
        ''' the anchor lists are empty.
        ''' </summary>
        Private _AllowDocTypeTargets As Boolean
        Public Property AllowDocTypeTargets As Boolean
            Get
                Return _AllowDocTypeTargets
            End Get
            Set(value As Boolean)
                _AllowDocTypeTargets = value
            End Set
        End Property

        Private _AllowEntTypeTargets As Boolean
        Public Property AllowEntTypeTargets As Boolean
            Get
                Return _AllowEntTypeTargets
            End Get
            Set(value As Boolean)
                _AllowEntTypeTargets = value
            End Set
        End Property

        ''' <summary>
        ''' LinkedViewCount is stored as given and is not derived from either anchor list.
        ''' </summary>
        Private _LinkedViewCount As Integer
        Public Property LinkedViewCount As Integer
            Get
                Return _LinkedViewCount
            End Get
            Set(value As Integer)
                _LinkedViewCount = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Count is not computed from Results, so the two can disagree, for example Count 50 while
    ''' Results holds 10 items.
    ''' </summary>
    Public Class SearchResult

        Private _Count As Integer
        Public Property Count As Integer
            Get
                Return _Count
            End Get
            Set(value As Integer)
                _Count = value
            End Set
        End Property

        Private _Results As New SearchResultItems
        Public Property Results As SearchResultItems
            Get
                Return _Results
            End Get
            Set(value As SearchResultItems)
                _Results = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves Count at zero and Results as the empty collection from the field initializer.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Assigns through the properties, so passing Nothing for results replaces the empty
        ''' default.
        ''' </summary>
        Public Sub New(count As Integer, results As SearchResultItems)
            Me.Count = count
            Me.Results = results
        End Sub

    End Class

    ''' <summary>
    ''' Each item maps string keys to values of any type; Add throws on a duplicate key, while the
    ''' indexer overwrites it.
    ''' </summary>
    Public Class SearchResultItem
        Inherits Dictionary(Of String, Object)
    End Class

    Public Class SearchResultItems
        Inherits List(Of SearchResultItem)

    End Class

    ''' <summary>
    ''' Sealed, so no subclass can extend this list of ViewUIO.
    ''' </summary>
    Public NotInheritable Class ViewCollectionUIO
        Inherits List(Of ViewUIO)
    End Class

End Namespace
