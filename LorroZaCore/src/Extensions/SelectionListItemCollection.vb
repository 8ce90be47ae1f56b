#Region " Imports "

Imports System.Collections.Generic
Imports System.Linq
Imports Sydatra
Imports Sydatra.Data.BoundList
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities
Imports NHibernate
Imports NHibernate.Criterion
Imports LorroZa.Core.Mapping
Imports LorroZa.Core.Services

#End Region

Namespace Extensions

#Region " Selection List Item Collection "

    ''' <summary>
    '''   Represents a collection of <see cref="SelectionListItem"/> objects.
    ''' </summary>
    Public NotInheritable Class SelectionListItemCollection
        Inherits ListCollection(Of SelectionList, SelectionListItem)
#Region " Constants "
        '''
        '''<summary>
        '''The maximum number of items that a search list can contain.
        '''</summary>
        '''
        Public Const MAX_LIST_ITEMS As Integer = 250
#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

        Friend Sub New(ByVal parent As SelectionList)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        '''   Adds an item to the list.
        ''' </summary>
        ''' <param name="item">The item to add to the list.</param>
        Public Overloads Function Add(ByVal item As SelectionListItem) As Boolean
            ' The size is taken before adding, so a column resize happens only when this item
            ' makes the list grow. The result is True only then.
            Dim sizeBefore As Integer = Me.Parent.BinarySize
            Me.Items.Add(item)

            ' Handle parent transference.
            If item.SelectionList Is Nothing Then
                item.SetParent(Me.Parent)
                item.Persist()
            End If

            ' Resize tables if needed.
            If Me.Parent.BinarySize > sizeBefore Then
                MultiSelectListColumn.Resize(Me.Parent)
                Return True
            End If

            Return False
        End Function


        ''' <summary>
        ''' Moves the items in this list to an alternate position in the list.
        ''' </summary>
        ''' <param name="dstID">The ID of the item to which the movement is targeted, or
        ''' <see langword="Nothing" /> to move the items to the end of the list.</param>
        ''' <param name="srcIDs">The IDs of the items to move to the targeted position.</param>
        ''' <exception cref="System.InvalidOperationException">The destination item does not
        ''' exist.</exception>
        Public Sub Move(ByVal dstID As Integer?, ByVal srcIDs As IEnumerable(Of Integer))

            ' With no destination, the items are appended in their current list order, not in the
            ' order of srcIDs.
            If Not dstID.HasValue Then
                For Each _item As SelectionListItem In SelectItems(srcIDs, reverse:=False)
                    Dim currentIndex As Integer = MyBase.IndexOfID(_item.Id)
                    If currentIndex <> -1 Then Me.Items.RemoveAt(currentIndex)
                    Me.Items.Add(_item)
                Next

                Return
            End If

            Dim index As Integer = MyBase.IndexOfID(dstID.Value)
            If index = -1 Then
                Throw New InvalidOperationException(
                    "The destination item '" & dstID.Value & "' does not exist!")
            End If

            ' Items come last-first and each is inserted at the same index, so they land before
            ' the destination in their original relative order.
            For Each _item As SelectionListItem In SelectItems(srcIDs, reverse:=True)

                Dim itemIndex As Integer = MyBase.IndexOfID(_item.Id)
                If itemIndex = -1 Then Continue For

                Me.Items.RemoveAt(itemIndex)
                ' Removing an item ahead of the destination shifts it left. For example, in A B C
                ' D with destination D at 3, moving A leaves index 2, giving B C A D.
                If itemIndex < index Then index -= 1
                Me.Items.Insert(index, _item)
            Next
        End Sub

        Private Function SelectItems(ByVal itemIds As IEnumerable(Of Integer), ByVal reverse As Boolean) As IEnumerable(Of SelectionListItem)

            ' The set drops duplicate IDs, and IDs not in the list are skipped. Each item is
            ' returned at most once, in list order.
            Dim idSet As New HashSet(Of Integer)(itemIds)
            Dim output As New List(Of SelectionListItem)(idSet.Count)

            For Each _item As SelectionListItem In MyBase.Items
                If Not idSet.Contains(_item.Id) Then Continue For

                If reverse Then
                    output.Insert(0, _item)
                Else
                    output.Add(_item)
                End If
            Next

            Return output
        End Function

#End Region

    End Class

#End Region

End Namespace
