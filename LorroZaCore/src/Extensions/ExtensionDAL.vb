' Tracks extension data for one entity row, identified by EntId and RowId, by keeping one
' ExtensionDAO per extension Id. Column calls route to the DAO of the column's extension and pass
' the column's Id. Getting, setting and undoing create the DAO on demand, while the change queries
' only look at existing DAOs and report False when none exists. Flushing pushes each DAO's pending
' work and can drop the DAO from the map.
Namespace Extensions
Public NotInheritable Class ExtensionDAL

  Private _entId As Integer
  Private _rowId As Integer

  Public Property EntId As Integer
    Get
      Return _entId
    End Get
    Private Set(value As Integer)
      _entId = value
    End Set
  End Property

  Public Property RowId As Integer
    Get
      Return _rowId
    End Get
    Private Set(value As Integer)
      _rowId = value
    End Set
  End Property

  Private ReadOnly DAOs As New Dictionary(Of Integer, ExtensionDAO)

  Friend Sub New(ByVal entId As Integer, ByVal rowId As Integer)
    Me.EntId = entId
    Me.RowId = rowId
  End Sub

  Public Sub Flush()
    For Each dao As ExtensionDAO In DAOs.Values
      dao.Flush()
    Next
    ' Cleared after flushing, so the next access creates fresh DAOs.
    DAOs.Clear()
  End Sub

  Public Sub Flush(ByVal ext As Extension, Optional ByVal remove As Boolean = False)
    Dim dao As ExtensionDAO = Nothing
    If DAOs.TryGetValue(ext.Id, dao) Then
      dao.Flush()
      If remove Then
        ' Without remove, the DAO stays and keeps serving later calls for this extension.
        DAOs.Remove(ext.Id)
      End If
    End If
  End Sub

  Public Function GetDAO(ByVal ext As Extension) As ExtensionDAO
    Dim dao As ExtensionDAO = Nothing
    ' Created lazily, so an extension never touched for this row has no DAO.
    If Not DAOs.TryGetValue(ext.Id, dao) Then
      dao = New ExtensionDAO(ext, EntId, RowId)
      DAOs(ext.Id) = dao
    End If
    Return dao
  End Function

  Public Function GetDAO(ByVal col As ExtensionColumn) As ExtensionDAO
    Return GetDAO(col.Extension)
  End Function


  Public Function GetObject(ByVal col As ExtensionColumn, Optional ByVal old As Boolean = False) As Object
    Return GetDAO(col).GetObject(col.Id, old)
  End Function

  Public Sub SetObject(ByVal col As ExtensionColumn, ByVal obj As Object)
    GetDAO(col).SetObject(col.Id, obj)
  End Sub

  Public Function HasChanged(ByVal col As ExtensionColumn) As Boolean
    Dim dao As ExtensionDAO = Nothing
    ' TryGetValue is used instead of GetDAO, so asking about an untouched column creates nothing
    ' and returns False.
    If DAOs.TryGetValue(col.Extension.Id, dao) Then
      Return dao.HasChanged(col.Id)
    Else
      Return False
    End If
  End Function

  Public Function HasChanges() As Boolean
    ' Stops at the first DAO that has changes.
    For Each dao As ExtensionDAO In DAOs.Values
      If dao.HasChanges() Then
        Return True
      End If
    Next
    Return False
  End Function

  Public Function HasChanges(ByVal ext As Extension) As Boolean

    Dim dao As ExtensionDAO = Nothing
    If DAOs.TryGetValue(ext.Id, dao) Then
      Return dao.HasChanges()
    Else
      Return False
    End If

  End Function

  Public Function UndoChanges(ByVal col As ExtensionColumn) As Boolean
    Return GetDAO(col).UndoChanges(col.Id)
  End Function

End Class

End Namespace
