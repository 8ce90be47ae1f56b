' Extension methods on EntityContext that resolve, for a rule node, the entity, the data-access
' object (ExtensionDAL), typed extension columns, list items, users, groups and identities the
' node refers to. Resolution starts at an ancestor chosen by the node's "depth" term or attribute:
' a number walks up that many levels, and any other text is passed on as a custom id. An optional
' "using" path of slash-separated entity reference columns is then followed, each hop reading a
' reference from the current DAL and moving to the referenced entity. Failed lookups return
' Nothing, while malformed input or a column of the wrong type raises RuleException against the
' node.
Imports System.Runtime.CompilerServices
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Extensions
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Internals

  Friend Module ContextExtensions

    <Extension>
    Friend Function GetEntity(etx As EntityContext, node As TreeNode) As EntityBase
      ' The context's row id only means something for the context's own entity, so it is kept only
      ' while the ancestor found below is that entity.
      Dim entID = etx.DAL.EntId, rowID = etx.DAL.RowId
      Dim entity = GetAncestorEntity(etx, node)
      If entity Is Nothing Then Return Nothing

      Dim path = GetUsingPath(node)
      If path Is Nothing Then Return entity

      ' The ancestor is another entity, so its data is read at row 0 instead of the context's
      ' current row.
      If entity.Id <> entID Then rowID = 0

      ' Each segment names an entity reference column, optionally with a "^" suffix handled by
      ' ParseColumnID.
      Dim splitter = path.Splitter("/"c).ToList
      If splitter.Count = 0 Then Throw New RuleException(node, "Invalid using path: {0}", path)

      For Each id In splitter
        ' Only the first hop can use a non-zero row; every later hop reads row 0 of the referenced
        ' entity, because rowID is reset after each step.
        Dim dal = ExtensionSession.GetCurrent.GetDAL(entity.Id, rowID)
        entity = GetReferencedEntity(etx, node, dal, id)
        If entity Is Nothing Then Return Nothing
        rowID = 0
      Next

      Return entity

    End Function

    <Extension()>
    Friend Function GetDAL(etx As EntityContext, node As TreeNode, col As ExtensionColumn) As ExtensionDAL
      ' Same walk as GetEntity, but it starts from the DAL for the ancestor and returns the DAL of
      ' the last referenced entity at row 0.
      Dim dal = GetAncestorDAL(etx, node, col)
      If dal Is Nothing Then Return Nothing

      Dim path = GetUsingPath(node)
      If path Is Nothing Then Return dal

      Dim splitter = path.Splitter("/"c).ToList
      If splitter.Count = 0 Then Throw New RuleException(node, "Invalid using path: {0}", path)

      For Each id In splitter
        Dim entity = GetReferencedEntity(etx, node, dal, id)
        If entity Is Nothing Then Return Nothing
        dal = ExtensionSession.GetCurrent.GetDAL(entity.Id, 0)
      Next

      Return dal
    End Function

    <Extension>
    Friend Function LoadMultiSelectColumn(etx As EntityContext, node As TreeNode, id As String, idTerm As Term) As MultiSelectListColumn
      id = etx.GetID(node, id, idTerm)

      ' A column of another kind casts to Nothing and is reported as the wrong type. The three
      ' loaders below follow the same pattern.
      Dim col = TryCast(etx.LoadExtensionColumn(node, id, Nothing), MultiSelectListColumn)
      If col Is Nothing Then Throw New RuleException(node, "'{0}' is not a Multi-Select List column.", id)

      Return col
    End Function

    <Extension>
    Friend Function LoadSingleSelectColumn(etx As EntityContext, node As TreeNode, id As String, idTerm As Term) As SingleSelectListColumn
      id = etx.GetID(node, id, idTerm)

      Dim col = TryCast(etx.LoadExtensionColumn(node, id, Nothing), SingleSelectListColumn)
      If col Is Nothing Then Throw New RuleException(node, "'{0}' is not a Single-Select List column.", id)

      Return col
    End Function

    <Extension>
    Friend Function LoadEntityColumn(etx As EntityContext, node As TreeNode, id As String, Optional idTerm As Term = Nothing) As EntityColumn
      id = etx.GetID(node, id, idTerm)

      Dim col = TryCast(etx.LoadExtensionColumn(node, id, Nothing), EntityColumn)
      If col Is Nothing Then Throw New RuleException(node, "'{0}' is not an Entity Reference column.", id)

      Return col
    End Function

    <Extension()>
    Friend Function LoadUserColumn(etx As EntityContext, node As TreeNode, id As String, idTerm As Term) As UserColumn
      id = etx.GetID(node, id, idTerm)

      Dim col = TryCast(etx.LoadExtensionColumn(node, id, Nothing), UserColumn)
      If col Is Nothing Then Throw New RuleException(node, "'{0}' is not a User Reference column.", id)

      Return col
    End Function

    <Extension()>
    Friend Function LoadListItem(etx As EntityContext, node As TreeNode, col As SingleSelectListColumn, itemID As String, oldValue As Boolean) As SelectionListItem
      ' An explicit item id wins. Otherwise the column's stored value, current or old as selected
      ' by oldValue, is read as an integer list item id.
      If itemID IsNot Nothing Then Return etx.LoadListItem(node, col, itemID)
      Dim dal = GetDAL(etx, node, col)
      If dal Is Nothing Then Return Nothing
      Dim id = dal.GetObject(col, oldValue)
      If id Is Nothing Then Return Nothing
      Return etx.LoadListItem(node, CInt(id))
    End Function

    <Extension>
    Friend Function LoadListItems(etx As EntityContext, node As TreeNode, col As MultiSelectListColumn, itemID As String, oldValue As Boolean) As List(Of SelectionListItem)
      ' The result is empty, not Nothing, when there is no DAL or no stored value. A stored value
      ' is expected to be an IList(Of Integer) of item ids.
      Dim items As New List(Of SelectionListItem)

      If itemID IsNot Nothing Then
        items.Add(etx.LoadListItem(node, col, itemID))
      Else
        Dim dal = GetDAL(etx, node, col)
        Dim objs As Object

        If dal IsNot Nothing Then
          objs = dal.GetObject(col, oldValue)
          If objs IsNot Nothing Then
            Dim ids = DirectCast(objs, IList(Of Integer))
            For Each id In ids
              items.Add(etx.LoadListItem(node, id))
            Next
          End If
        End If
      End If

      Return items

    End Function

    ''' <summary>
    ''' With no depth the context's own DAL is used. A numeric depth of 0 gives the same DAL, a
    ''' negative one gives Nothing, and a positive one is passed on only as a level, so "2" becomes
    ''' level 2 with no custom id. Non-numeric text becomes a custom id at level 0.
    ''' </summary>
    Private Function GetAncestorDAL(etx As EntityContext, node As TreeNode, col As ExtensionColumn) As ExtensionDAL
      Dim depth = GetAncestorDepth(etx, node)
      If depth Is Nothing Then Return etx.DAL
      If col.Extension.IsList Then Throw New RuleException(node, "List Data Extensions do not support depth.")

      Dim level = 0
      If Integer.TryParse(depth, level) Then
        If level = 0 Then Return etx.DAL
        If level < 0 Then Return Nothing
        depth = Nothing
      End If

      Dim entity = GetAncestorEntity(etx, depth, level)
      If entity Is Nothing Then Return Nothing
      Return ExtensionSession.GetCurrent.GetDAL(entity.Id, 0)
    End Function

    ''' <summary>
    ''' A "depth" term takes precedence and must evaluate to non-blank text. A blank or missing
    ''' attribute yields Nothing.
    ''' </summary>
    Private Function GetAncestorDepth(etx As EntityContext, node As TreeNode) As String
      Dim term = node.GetTerm("depth", False)
      If term Is Nothing Then Return node.GetString("depth", Nothing).TrimOrNull
      Dim depth = term.GetString(etx)
      If String.IsNullOrWhiteSpace(depth) Then Throw New RuleException(term.Node, "Depth term must have a value.")
      Return depth.TrimOrNull
    End Function

    ''' <summary>
    ''' Unlike GetAncestorDAL, level 0 and negative levels are not short-circuited here; they go
    ''' straight to the overload below.
    ''' </summary>
    Private Function GetAncestorEntity(etx As EntityContext, node As TreeNode) As EntityBase
      Dim depth = GetAncestorDepth(etx, node)
      If depth Is Nothing Then Return etx.GetTargetEntity(0)
      Dim level = 0
      If Integer.TryParse(depth, level) Then depth = Nothing
      Return GetAncestorEntity(etx, depth, level)
    End Function

    ''' <summary>
    ''' When the context DAL has no entity id (EntId 0), the parent becomes the base and uses up one
    ''' level. For example, depth 2 becomes level 1 from the parent, while depth 0 with no custom id
    ''' gives Nothing.
    ''' </summary>
    Private Function GetAncestorEntity(etx As EntityContext, customID As String, depth As Integer) As EntityBase
      Dim id = etx.DAL.EntId
      If id = 0 Then
        If etx.Parent Is Nothing Then Return Nothing
        If depth <= 0 AndAlso customID Is Nothing Then Return Nothing
        If depth > 0 Then depth -= 1
        id = etx.Parent.Id
      End If
      If customID IsNot Nothing Then Return etx.GetEntity(id, customID)
      Return etx.GetEntity(id, depth)
    End Function

    Private Function GetReferencedEntity(etx As EntityContext, node As TreeNode, dal As ExtensionDAL, columnID As String) As EntityBase
      Dim depth As Integer? = Nothing, customID As String = Nothing
      ' Strips any "^" suffix and sets depth or customID from it.
      columnID = ParseColumnID(columnID, customID, depth)

      Dim col = LoadEntityColumn(etx, node, columnID, Nothing)
      ' Always reads the current value, never the old one.
      Dim refID = dal.GetObject(col, False)
      If refID Is Nothing Then Return Nothing

      Dim entID = CInt(refID)

      ' A numeric suffix also sets customID, but depth is checked first, so "col^3" resolves by
      ' level 3.
      If depth IsNot Nothing Then Return etx.GetEntity(entID, depth.Value)
      If Not String.IsNullOrWhiteSpace(customID) Then Return etx.GetEntity(entID, customID)
      Return etx.GetEntity(entID)

    End Function

    Private Function GetUsingPath(node As TreeNode) As String
      Return node.GetString("using", Nothing).TrimOrNull
    End Function

    ''' <summary>
    ''' "col^" gives depth 1, "col^2" gives depth 2, and "col^x" gives customID "x". With no caret,
    ''' or a caret in the first position (index 0 or -1), the id is returned unchanged.
    ''' </summary>
    Private Function ParseColumnID(columnID As String, ByRef customID As String, ByRef depth As Integer?) As String
      Dim index = columnID.IndexOf("^"c)
      If index <= 0 Then Return columnID
      customID = columnID.Substring(index + 1)
      If String.IsNullOrWhiteSpace(customID) Then
        depth = 1
      Else
        Dim num = 0
        If Integer.TryParse(customID, num) Then depth = num
      End If
      Return columnID.Substring(0, index)
    End Function

    <Extension>
    Friend Function LoadIdentity(etx As EntityContext, node As TreeNode, id As String, idTerm As Term) As Identity
      Dim result As Identity

      ' A blank id means the current user rather than an error.
      id = etx.GetID(node, id, idTerm)

      If String.IsNullOrWhiteSpace(id) Then
        result = User.GetCurrentUser
      Else
        result = Identity.Load(id)
        If result Is Nothing Then Throw New RuleException(node, "Identity '{0}' not found.", id)
      End If

      Return result
    End Function

    <Extension>
    Friend Function LoadGroup(etx As EntityContext, node As TreeNode, id As String, Optional idTerm As Term = Nothing) As Group
      Dim groupID As Integer
      Dim grp As Group

      id = etx.GetID(node, id, idTerm)

      ' Numeric text loads by id and anything else loads by name. Not found throws.
      If Integer.TryParse(id, groupID) Then grp = Group.Load(groupID) Else grp = Group.LoadByName(id)
      If grp Is Nothing Then Throw New RuleException(node, "Group '{0}' not found.", id)

      Return grp
    End Function

    <Extension>
    Friend Function LoadUser(etx As EntityContext, node As TreeNode, id As String, Optional idTerm As Term = Nothing) As User
      Dim usr As User

      id = etx.GetID(node, id, idTerm)
      If String.IsNullOrWhiteSpace(id) Then
        usr = User.GetCurrentUser
      Else
        Dim userID = 0
        If Integer.TryParse(id, userID) Then usr = User.Load(userID) Else usr = User.LoadByName(id)
        If usr Is Nothing Then Throw New RuleException(node, "User not found: {0}", id)
      End If

      Return usr
    End Function

    <Extension()>
    Friend Function IsGroup(etx As EntityContext, node As TreeNode, id As String, Optional idTerm As Term = Nothing) As Boolean
      Dim groupID As Integer
      Dim grp As Group

      id = etx.GetID(node, id, idTerm)
      If Integer.TryParse(id, groupID) Then
        grp = Group.Load(groupID)
      Else
        grp = Group.LoadByName(id)
      End If

      Return grp IsNot Nothing
    End Function

    <Extension()>
    Friend Function IsUser(etx As EntityContext, node As TreeNode, id As String, Optional idTerm As Term = Nothing) As Boolean
      Dim usr As User

      id = etx.GetID(node, id, idTerm)

      If String.IsNullOrWhiteSpace(id) Then
        usr = User.GetCurrentUser
      Else
        Dim num = 0
        If Integer.TryParse(id, num) Then
          usr = User.Load(num)
        Else
          usr = User.LoadByName(id)
        End If
      End If

      Return usr IsNot Nothing
    End Function

  End Module

End Namespace
