Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

Namespace Processes
    ''' <summary>
    ''' Represents the base class for all process nodes.
    ''' </summary>
    Public MustInherit Class ProcessNode
        Inherits ElementWithCustomId(Of ProcessNode, Integer)
        Private _icon As String
        Private _process As Process
        Private _parent As ProcessNode
        Private _children As New ProcessNodeList(Me)
        ''' <summary>
        ''' Id of the enclosing key. SetParent keeps it in step. It is Nothing for a key itself and
        ''' for a node with no key above it.
        ''' </summary>
        Private _KeyId As Nullable(Of Integer)

        ''' <summary>
        ''' Gets the process node class.
        ''' </summary>
        ''' <value>ProcessDecision or ProcessKey or ProcessStage.</value>
        Public MustOverride ReadOnly Property NodeClass As String

        ''' <summary>
        ''' Gets the parent key in the process.
        ''' </summary>
        ''' <returns>Returns the parent key. If the node is also a key, it will be the node itself.</returns>
        Public MustOverride Function [GetKey]() As ProcessKey

        ''' <summary>
        ''' Gets the parent stage in the process.
        ''' </summary>
        ''' <returns>Returns the parent stage. If the node is also a stage, it will be the node itself.</returns>
        Public MustOverride Function [GetStage]() As ProcessStage

        ''' <summary>
        ''' Determines if the given process node is a valid child of this node.
        ''' </summary>
        ''' <param name="child">The process node to check.</param>
        ''' <returns>True if this process node can have the given node as a child, otherwise False.</returns>
        Public MustOverride Function IsValidChild(child As ProcessNode) As Boolean

        <Auditable()> _
        Protected Overridable Property KeyId As Nullable(Of Integer)
            Get
                Return _KeyId
            End Get
            Set(value As Nullable(Of Integer))
                _KeyId = value
            End Set
        End Property

        ''' <summary>
        ''' Derived from the node's position in its owning list. The setter discards any assigned
        ''' value, so order always comes from the list. The value is -1 for a detached node.
        ''' </summary>
        <Auditable()> _
        Protected Overridable Property Sequence As Integer
            Get
                If Parent IsNot Nothing Then
                    Return Parent.Children.IndexOf(Me)
                ElseIf Process IsNot Nothing Then
                    Return Process.Children.IndexOf(Me)
                End If

                Return -1
            End Get
            Set(value As Integer)
            End Set
        End Property

        ''' <summary>
        ''' Gets the node icon.
        ''' </summary>
        <Auditable()> _
        Public Overridable Property Icon As String
            Get
                ' A blank icon is always exposed and stored as Nothing.
                Return If([String].IsNullOrWhiteSpace(_icon), Nothing, _icon)
            End Get
            Set(value As String)
                If [String].IsNullOrWhiteSpace(value) Then
                    _icon = Nothing
                Else
                    _icon = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the process of this node.
        ''' </summary>
        <Auditable("ProcessId")> _
        Public Overridable Property Process As Process
            Get
                Return _process
            End Get
            Protected Friend Set(value As Process)
                _process = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the parent node.
        ''' </summary>
        <Auditable("ParentId")> _
        Public Overridable Property Parent As ProcessNode
            Get
                Return _parent
            End Get
            Protected Set(value As ProcessNode)
                _parent = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the child nodes.
        ''' </summary>
        Public Overridable Property Children As ProcessNodeList
            Get
                Return _children
            End Get
            Protected Set(value As ProcessNodeList)
                _children = value
            End Set
        End Property

        ''' <summary>
        ''' Constructs an empty process node.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Constructs a new process node.
        ''' </summary>
        ''' <param name="name">The node name.</param>
        ''' <param name="desc">The node description.</param>
        Protected Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
        End Sub

        ''' <summary>
        ''' Determines the number of decisions contained in this node and its descendants.
        ''' </summary>
        ''' <returns>The number of decisions.</returns>
        Public Overridable Function DecisionCount() As Long
            ' The count covers this node and all descendants. With no stages in the subtree, the
            ' result is 0 and no query runs.
            Dim stageIds As IList(Of Integer) = GetStageIds()

            If stageIds.Count = 0 Then
                Return 0
            End If

            Dim decisionIds As IList(Of Integer) = GetDecisionIds()

            ' A placeholder 0 keeps the IN-list parameter from being empty. For this to work, 0
            ' must never be a real decision Id.
            If decisionIds.Count = 0 Then
                decisionIds.Add(0)
            End If

            Return Me.GetQuery("ProcessNode.DecisionCount").SetParameterList("sidlist", stageIds.ToArray()).SetParameterList("didlist", decisionIds.ToArray()).Count()
        End Function

        ''' <summary>
        ''' Lists all decisions contained in this node and its descendants.
        ''' </summary>
        ''' <returns>A list of decisions.</returns>
        Public Overridable Function DecisionList() As IList(Of ProcessDecision)
            Dim stageIds As IList(Of Integer) = GetStageIds()

            If stageIds.Count = 0 Then
                Return New List(Of ProcessDecision)
            End If

            Dim decisionIds As IList(Of Integer) = GetDecisionIds()

            ' Same placeholder as in DecisionCount.
            If decisionIds.Count = 0 Then
                decisionIds.Add(0)
            End If

            Return Me.GetQuery("ProcessNode.DecisionList").SetParameterList("sidlist", stageIds).SetParameterList("didlist", decisionIds).List(Of ProcessDecision)()
        End Function

        ''' <summary>
        ''' Removes this element from the data store.
        ''' </summary>
        Public Overrides Sub [Delete]()
            ' A detached node is deleted directly.
            If Parent Is Nothing AndAlso Process Is Nothing Then
                MyBase.Delete()
            ElseIf Parent Is Nothing AndAlso Process IsNot Nothing Then
                ' The owning list handles removal first. The element is deleted directly only when
                ' the list returns False.
                If Not Process.Children.Delete(Me) Then
                    MyBase.Delete()
                End If
            ElseIf Not Parent.Children.Delete(Me) Then
                MyBase.Delete()
            End If
        End Sub

        ''' <summary>
        ''' Determines the number of entities using this node and its descendants.
        ''' </summary>
        ''' <returns>The number of entities.</returns>
        Public Overridable Function EntityCount() As Long
            Dim stageIds As IList(Of Integer) = GetStageIds()

            ' With no stages in the subtree, no entity can use it, so the result is 0 without a
            ' query.
            If stageIds.Count = 0 Then
                Return 0
            End If

            Return Me.GetQuery("ProcessNode.EntityCount").SetParameterList("idlist", stageIds.ToArray()).Count()
        End Function

        ''' <summary>
        ''' Determines if this node has children.
        ''' </summary>
        ''' <returns>True if the node has children, otherwise False.</returns>
        Public Overridable Function HasChildren() As Boolean
            Return Me.GetQuery("ProcessNode.HasChildren").SetInt32("id", Me.Id).Exists()
        End Function

        ''' <summary>
        ''' Moves this node to after the specified destination node.
        ''' </summary>
        ''' <param name="dst">The destination node.</param>
        Public Overridable Sub MoveTo(dst As ProcessNode)
            ' The node moves out of its current list. With dst Nothing it goes to the end of the
            ' process root. Otherwise it becomes the last child of dst.
            If Parent Is Nothing Then
                Process.Children.Move(Me, dst)
            Else
                Parent.Children.Move(Me, dst)
            End If
        End Sub

        ''' <summary>
        ''' Moves this node to before or after the specified destination node.
        ''' </summary>
        ''' <param name="dst">The destination node.</param>
        ''' <param name="after">If true, node is placed after, otherwise before.</param>
        Public Overridable Sub MoveTo(dst As ProcessNode, after As Boolean)
            ' Also rejects dst being this node. A Nothing dst throws ArgumentNullException.
            If Me.IsAncestorOf(dst) Then
                Throw New InvalidOperationException("Cannot move a node to itself or its descendants!")
            End If

            If Parent Is Nothing Then
                Process.Children.Move(Me, dst, after)
            Else
                Parent.Children.Move(Me, dst, after)
            End If
        End Sub

        Protected Friend Overridable Sub SetParent(parent As ProcessNode)
            ' Parent must be assigned before GetKey, because GetKey walks up through Parent.
            Me.Parent = parent

            Dim Key As ProcessKey = [GetKey]()

            ' A key never records itself as its own KeyId.
            If Key IsNot Nothing AndAlso Key IsNot Me Then
                Me.KeyId = Key.Id
            Else
                Me.KeyId = Nothing
            End If
        End Sub

#Region " Decision List Helper "
        Private Function GetDecisionIds() As IList(Of Integer)
            Dim idList As IList(Of Integer) = New List(Of Integer)

            GetDecisionIds(idList)

            Return idList
        End Function

        Private Sub GetDecisionIds(idList As IList(Of Integer))
            ' Matched by the exact NodeClass string. The walk includes this node and then recurses
            ' depth-first through all children.
            If Me.NodeClass.Equals("ProcessDecision") Then
                idList.Add(Me.Id)
            End If

            For Each node As ProcessNode In Me.Children
                node.GetDecisionIds(idList)
            Next
        End Sub
#End Region

#Region " Stage List Helper "
        Private Function GetStageIds() As IList(Of Integer)
            Dim idList As IList(Of Integer) = New List(Of Integer)

            GetStageIds(idList)

            Return idList
        End Function

        Private Sub GetStageIds(idList As IList(Of Integer))
            If Me.NodeClass.Equals("ProcessStage") Then
                idList.Add(Me.Id)
            End If

            For Each node As ProcessNode In Me.Children
                node.GetStageIds(idList)
            Next
        End Sub
#End Region

#Region " Move Helpers "
        ''' <summary>
        ''' Walks up from dst through Parent, including dst itself. For example, moving a stage onto
        ''' one of its own decisions throws.
        ''' </summary>
        Private Function IsAncestorOf(dst As ProcessNode) As Boolean
            If dst Is Nothing Then
                Throw New ArgumentNullException("dst")
            End If

            While dst IsNot Nothing
                ' Nodes are compared by Id, not by reference.
                If Me.Id = dst.Id Then
                    Return True
                End If

                dst = dst.Parent
            End While

            Return False
        End Function
#End Region

    End Class
End Namespace
