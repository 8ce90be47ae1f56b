' Describes the starting point of a query as an ordered list of nodes. Each node holds a set of
' entity type IDs and an optional name, and the anchor also holds a set of document type IDs used
' by file-based queries. Anchor paths are merged into the nodes position by position, so node N
' collects the IDs seen at step N across all paths. Nodes and doc-type targets both serialize
' their ID sets as comma-separated strings and load the matching EntityType or DocumentType
' objects on demand. Clean uses those loads to drop IDs that no longer resolve, GetCacheKey turns
' the anchor into an order-stable text key, and the Clone overloads copy or merge anchors.
Imports System.Runtime.Serialization
Imports System.Text

Namespace Queries

    ''' <summary>
    ''' Defines the ultimate 'starting point', or entity type
    ''' of an <see cref="AnchorPath">Anchor Path</see>
    ''' </summary>
    ''' 
    ''' <remarks>Each 'Path' points to a different property 
    ''' or field of the 'target' entity type.</remarks>
    ''' 
    ''' 
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries", Name:="Anchor")>
    Public NotInheritable Class QueryAnchor
        Implements IEnumerable(Of QueryAnchor.Node)

#Region " Properties "

        ''' <summary>
        ''' Backing store for DocTypes; it is created on first read, so callers never see Nothing.
        ''' </summary>
        Private _docTypes As DocTypeTargets

        ''' <summary>
        ''' Serialized member. Node order matters, because position N matches step N of an anchor
        ''' path.
        ''' </summary>
        <DataMember>
        Private Property Nodes As New List(Of Node)

        Public ReadOnly Property Count As Integer
            Get
                Return Nodes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Node
            Get
                Return Nodes(index)
            End Get
        End Property

        <DataMember>
        Public Property DocTypes As DocTypeTargets
            Get
                ' This also covers a deserialized anchor that had no doc types, and the reset that
                ' Clean performs for non-file queries.
                If (_docTypes Is Nothing) Then _docTypes = New DocTypeTargets()
                Return _docTypes
            End Get
            Private Set(value As DocTypeTargets)
                _docTypes = value
            End Set
        End Property

#End Region

#Region " Add* "

        Public Sub Add(item As Node)
            Nodes.Add(item)
        End Sub

        ''' <summary>
        ''' Grows the node list to the path's length, then adds step i's ID to node i. For example,
        ''' an anchor with one node and a three-step path gains two empty nodes, and nodes 0, 1 and
        ''' 2 each receive the matching step's ID. Nodes beyond the path's length are left as they
        ''' are.
        ''' </summary>
        Public Sub Add(path As AnchorPath)
            For index As Integer = Count To path.Count - 1
                Add(New Node())
            Next
            For index As Integer = 0 To path.Count - 1
                Nodes(index).Add(path.Item(index).ID)
            Next
        End Sub

#End Region

#Region " Methods* "

        ''' <summary>
        ''' Each node reloads its entity types and keeps only the IDs that load. File-based queries
        ''' prune doc types the same way. Other queries drop them, and the DocTypes getter returns
        ''' an empty set on the next access.
        ''' </summary>
        Public Sub Clean(isFileBased As Boolean)
            'Clean the EntityTypes of each Anchor Node
            For Each n As Node In Nodes
                n.Clean()
            Next
            If (isFileBased) Then
                'Clean DocumentTypes for File-based queries
                DocTypes.Clean()
            Else
                DocTypes = Nothing
            End If
        End Sub

        Public Sub Clear()
            Nodes.Clear()
        End Sub

        ''' <summary>
        ''' Unlike Clear, this also empties the document type targets.
        ''' </summary>
        Public Sub Reset()
            Clear()
            DocTypes.Clear()
        End Sub

        Friend Function Clone() As QueryAnchor
            Dim newAnchor As New QueryAnchor()
            For Each item As Node In Nodes
                newAnchor.Add(item.Clone())
            Next
            newAnchor.DocTypes = DocTypes.Clone() 'if there are any doc types
            Return newAnchor
        End Function

        ''' <summary>
        ''' Merges with another anchor: this anchor's nodes are kept unless it has none and the
        ''' other has some. For example, if Me has 0 nodes and that has 2, the copy gets that's 2
        ''' nodes; if both have nodes, Me wins. Doc types follow the same rule independently.
        ''' </summary>
        Friend Function Clone(that As QueryAnchor) As QueryAnchor
            Dim newAnchor As New QueryAnchor()
            Dim anchor As QueryAnchor = that
            If (Count > 0) OrElse (that.Count = 0) Then anchor = Me
            ' copy EntityTypes (from 'anchor')
            For Each item As Node In anchor.Nodes
                newAnchor.Add(item.Clone())
            Next
            newAnchor.DocTypes = DocTypes.Clone(that.DocTypes) 'if there are any doc types
            Return newAnchor
        End Function

        ''' <summary>
        ''' Nodes are joined with ":" in list order, and each node's IDs are sorted and joined with
        ''' ",". File-based keys then append ";" and the sorted doc type IDs. For example, nodes
        ''' {3,1} and {7} with doc types {5,2} give "1,3:7;2,5", and with isFileBased False just
        ''' "1,3:7".
        ''' </summary>
        Friend Function GetCacheKey(Optional isFileBased As Boolean = True) As String
            Dim sb As New StringBuilder()
            If (Count > 0) Then
                sb.Append(Nodes(0).GetCacheKey())
                For index = 1 To Count - 1
                    sb.Append(":")
                    sb.Append(Nodes(index).GetCacheKey())
                Next
            End If
            If isFileBased Then
                sb.Append(";")
                sb.Append(DocTypes.GetCacheKey())
            End If
            Return sb.ToString()
        End Function

        Friend Sub Insert(index As Integer, item As Node)
            Nodes.Insert(index, item)
        End Sub

#End Region

#Region " Interface Implementations "

        Private Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
            Return Nodes.GetEnumerator()
        End Function

        Private Function GetEnumeratorEx() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

#Region " Classes "

        <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries", Name:="Node")>
        Public NotInheritable Class Node
            Implements IEnumerable(Of Integer)

            ''' <summary>
            ''' Cache filled by GetEntityTypes and reset only by Clean; adding IDs leaves it as it
            ''' was.
            ''' </summary>
            Private _name As String
            Private _typeIDs As ISet(Of Integer)
            Private _entTypes As IList(Of EntityType)

#Region " Constructors "

            Public Sub New()

            End Sub

            Public Sub New(types As IEnumerable(Of Integer))
                If (types IsNot Nothing) Then Add(types)
            End Sub

            Friend Sub New(name As String, Optional types As IEnumerable(Of Integer) = Nothing)
                Me.Name = name
                If (types IsNot Nothing) Then Add(types)
            End Sub

#End Region

#Region " Properties "

            Public ReadOnly Property Count As Integer
                Get
                    Return Types.Count
                End Get
            End Property

            ''' <summary>
            ''' The getter and setter both turn blank or whitespace names into Nothing, so such
            ''' names are left out of the serialized output.
            ''' </summary>
            <DataMember(EmitDefaultValue:=False)>
            Public Property Name As String
                Get
                    Return If(String.IsNullOrWhiteSpace(_name), Nothing, _name)
                End Get
                Set(value As String)
                    If String.IsNullOrWhiteSpace(value) Then
                        _name = Nothing
                    Else
                        _name = value
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Created on first access, which also covers instances produced by deserialization
            ''' where no constructor ran.
            ''' </summary>
            Public ReadOnly Property Types As ISet(Of Integer)
                Get
                    If (_typeIDs Is Nothing) Then _typeIDs = New HashSet(Of Integer)()
                    Return _typeIDs
                End Get
            End Property

            ''' <summary>
            ''' Serialized form of Types; for example, {4,9} becomes "4,9" and an empty set is
            ''' omitted. The setter adds to the existing set rather than replacing it, and each
            ''' entry must convert with CInt or the assignment throws.
            ''' </summary>
            <DataMember(Name:="Types", EmitDefaultValue:=False)>
            Protected Property TypesCSV As String
                Get
                    Return If(Types.Count > 0, String.Join(",", Types), Nothing)
                End Get
                Set(value As String)
                    If (Not String.IsNullOrWhiteSpace(value)) Then
                        For Each id As String In value.Split(","c)
                            Types.Add(CInt(id))
                        Next
                    End If
                End Set
            End Property

#End Region

#Region " Add* "

            Public Sub Add(id As Integer)
                If (Not Types.Contains(id)) Then Types.Add(id)
            End Sub

            Public Sub Add(types As IEnumerable(Of Integer))
                For Each t In types
                    Add(t)
                Next
            End Sub

#End Region

#Region " Methods* "

            Public Sub Clear()
                Name = Nothing
                Types.Clear() 'no types: empty list
            End Sub

            ''' <summary>
            ''' Drops the cached list first so the types are reloaded. It then rebuilds Types from
            ''' the ones that loaded, removing any ID for which EntityType.Load returned Nothing.
            ''' </summary>
            Friend Sub Clean()
                _entTypes = Nothing
                Dim list = GetEntityTypes()
                Types.Clear()
                For Each item As EntityType In list
                    Types.Add(item.Id)
                Next
            End Sub

            ''' <summary>
            ''' The new node gets its own copy of the IDs through Add; the entity type cache is not
            ''' carried over.
            ''' </summary>
            Friend Function Clone() As Node
                Return New Node(Name, Types)
            End Function

            ''' <summary>
            ''' Sorting makes the key independent of set order, so {5,2} and {2,5} both give "2,5".
            ''' </summary>
            Friend Function GetCacheKey() As String
                Return String.Join(",", Types.OrderBy(Function(id) id))
            End Function

            ''' <summary>
            ''' Loads each ID once and keeps only those that resolve, so the list can be shorter
            ''' than Types.
            ''' </summary>
            Friend Function GetEntityTypes() As IList(Of EntityType)
                If (_entTypes Is Nothing) Then
                    _entTypes = New List(Of EntityType)
                    For Each key In Types
                        Dim t = EntityType.Load(key)
                        If (t IsNot Nothing) Then _entTypes.Add(t)
                    Next
                End If
                Return _entTypes
            End Function

            ''' <summary>
            ''' Returns Nothing when there are no IDs or none of them resolve; otherwise the names
            ''' are sorted and joined with ", ".
            ''' </summary>
            Friend Function GetTypeNames() As String
                If (Count = 0) Then Return Nothing
                Dim list = GetEntityTypes()
                If (list.Count = 0) Then Return Nothing
                Dim names As New List(Of String)
                For Each t In list
                    names.Add(t.Name)
                Next
                names.Sort()
                Return String.Join(", ", names)
            End Function

#End Region

#Region " Interface Implementations "

            Private Function GetEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
                Return Types.GetEnumerator()
            End Function

            Private Function GetEnumeratorEx() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

#End Region

        End Class

        <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries", Name:="DocTypes")>
        Public NotInheritable Class DocTypeTargets
            Implements IEnumerable(Of Integer)

            ''' <summary>
            ''' Created on first access like Node.Types; _docTypes caches the loaded DocumentType
            ''' objects until Clean clears it.
            ''' </summary>
            Private _items As ISet(Of Integer)
            Private _docTypes As IList(Of LorroZa.Core.Files.DocumentType)

#Region " Constructors "

            Friend Sub New()

            End Sub

#End Region

#Region " Properties "

            Public ReadOnly Property Count As Integer
                Get
                    Return Items.Count
                End Get
            End Property

            Private ReadOnly Property Items As ISet(Of Integer)
                Get
                    If (_items Is Nothing) Then _items = New HashSet(Of Integer)()
                    Return _items
                End Get
            End Property

            ''' <summary>
            ''' Unlike Node.TypesCSV, a non-blank value replaces the current IDs, while a blank
            ''' value leaves them untouched.
            ''' </summary>
            <DataMember(Name:="Items", EmitDefaultValue:=False)>
            Protected Property ItemsCSV As String
                Get
                    Return If(Items.Count > 0, String.Join(",", Items), Nothing)
                End Get
                Set(value As String)
                    If (Not String.IsNullOrWhiteSpace(value)) Then
                        Items.Clear()
                        For Each id As String In value.Split(","c)
                            Items.Add(CInt(id))
                        Next
                    End If
                End Set
            End Property

#End Region

#Region " Methods* "

            Public Sub Add(docTypeId As Integer)
                Items.Add(docTypeId)
            End Sub

            Public Sub Clear()
                Items.Clear()
            End Sub

            ''' <summary>
            ''' Same reload-and-prune sequence as Node.Clean, using DocumentType.Load.
            ''' </summary>
            Friend Sub Clean()
                _docTypes = Nothing
                Dim list = GetDocTypes()
                Clear()
                For Each item As Files.DocumentType In list
                    Items.Add(item.Id)
                Next
            End Sub

            Friend Function Clone() As DocTypeTargets
                Dim newItem As New DocTypeTargets
                For Each item As Integer In Items
                    newItem.Add(item)
                Next
                Return newItem
            End Function

            ''' <summary>
            ''' Keeps this set unless it is empty and the other is not; either way the result is a
            ''' fresh copy.
            ''' </summary>
            Friend Function Clone(that As DocTypeTargets) As DocTypeTargets
                If ((Count > 0) OrElse (that.Count = 0)) Then
                    Return Clone()
                Else
                    Return that.Clone()
                End If
            End Function

            Friend Function GetCacheKey() As String
                Return String.Join(",", Items.OrderBy(Function(id) id))
            End Function

            ''' <summary>
            ''' Each ID is loaded once and unresolved ones are skipped; the list is reused until
            ''' Clean resets it.
            ''' </summary>
            Friend Function GetDocTypes() As IList(Of Files.DocumentType)
                If (_docTypes Is Nothing) Then
                    _docTypes = New List(Of Files.DocumentType)
                    For Each key In Items
                        Dim t = Files.DocumentType.Load(key)
                        If (t IsNot Nothing) Then _docTypes.Add(t)
                    Next
                End If
                Return _docTypes
            End Function

#End Region

#Region " Interface Implementations "

            Private Function GetEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
                Return Items.GetEnumerator()
            End Function

            Private Function GetEnumeratorEx() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

#End Region

        End Class

#End Region

    End Class

End Namespace
