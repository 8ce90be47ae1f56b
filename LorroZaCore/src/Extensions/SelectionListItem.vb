Namespace Extensions

    ''' <summary>
    ''' An item of a selection list: a label shown for a value. Each item holds the index of its
    ''' bit in the multi-select columns of its list, given when it joins the list.
    ''' </summary>
    <Auditable()>
    Public Class SelectionListItem
        Inherits ElementWithCustomId(Of SelectionListItem, Integer)

#Region " Properties "

        Public Overridable Property SelectionList As SelectionList

        ''' <summary>
        ''' The item's text, kept as the element's name.
        ''' </summary>
        Public Overridable Property Label As String
            Get
                Return Me.Name
            End Get
            Set(value As String)
                Me.Name = value
            End Set
        End Property

        <Auditable()>
        Public Overridable Property Value As String

        <Auditable()>
        Public Overridable Property Icon As String

        <Auditable()>
        Public Overridable Property IsDisabled As Boolean

        ''' <summary>
        ''' The item's bit in a multi-select column; indexes are never given twice in a list.
        ''' </summary>
        Protected Overridable Property Index As Integer

        ''' <summary>
        ''' The 1-based byte of the item's bit in a multi-select column.
        ''' </summary>
        Public Overridable ReadOnly Property BinIndex As Integer
            Get
                Return Me.Index \ 8 + 1
            End Get
        End Property

        ''' <summary>
        ''' The item's bit within that byte.
        ''' </summary>
        Public Overridable ReadOnly Property ByteMask As Integer
            Get
                Return 1 << (Me.Index Mod 8)
            End Get
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

        Public Sub New(label As String, value As String, Optional icon As String = Nothing)
            MyBase.New(label)
            Me.Value = value
            Me.Icon = icon
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Joins the item to the list, taking the list's next bit index.
        ''' </summary>
        Protected Friend Overridable Sub SetParent(list As SelectionList)
            Me.SelectionList = list
            Me.Index = list.GetNextIndex()
        End Sub

        ''' <summary>
        ''' The item leaves its list first (the list's Delete comes back here), so the others keep their
        ''' places.
        ''' </summary>
        Public Overrides Sub Delete()
            If Me.SelectionList IsNot Nothing AndAlso Me.SelectionList.Items.Delete(Me) Then Return
            MyBase.Delete()
        End Sub

        ''' <summary>
        ''' Whether extension data holds the item in any column of its list.
        ''' </summary>
        Public Overridable Function InUse() As Boolean
            If Me.SelectionList Is Nothing Then Return False
            Return Me.SelectionList.InUseList().Any(Function(col) col.InUse(Me))
        End Function

        ''' <summary>
        ''' The item of the list with the given custom ID.
        ''' </summary>
        Public Overloads Shared Function Load(listID As Integer, itemCID As String) As SelectionListItem
            Return GetQuery("SelectionListItem.LoadByList").SetInt32("list", listID).SetString("cid", itemCID).UniqueResult(Of SelectionListItem)()
        End Function

        ''' <summary>
        ''' The item with the given custom ID of the list with the given custom ID.
        ''' </summary>
        Public Overloads Shared Function Load(listCID As String, itemCID As String) As SelectionListItem
            Return GetQuery("SelectionListItem.LoadByListCustomId").SetString("list", listCID).SetString("cid", itemCID).UniqueResult(Of SelectionListItem)()
        End Function

#End Region

    End Class

End Namespace
