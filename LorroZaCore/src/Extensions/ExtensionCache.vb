' Memoizes loads of extensions, extension columns and selection list items in three dictionaries
' whose string keys are matched case-insensitively. Each getter builds a key and returns the
' stored object on a hit; otherwise it loads, stores and returns it, keeping whatever Load
' returned. No code here removes entries, so a loaded object stays for the life of the cache.
Namespace Extensions
Public NotInheritable Class ExtensionCache

  Private ReadOnly Extensions As New Dictionary(Of String, Extension)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Return the Extension with the given ID. Load if necessary.
  ''' </summary>
  Public Function GetExtension(ByVal extID As Integer) As Extension

    Dim ext As Extension = Nothing
    ' The "ext:" prefix keeps integer lookups apart from string ids in the same dictionary; for
    ' example, 5 becomes "ext:5".
    Dim key As String = "ext:" & extID

    If Not Extensions.TryGetValue(key, ext) Then
      ext = Extension.Load(extID)
      Extensions(key) = ext
    End If

    Return ext

  End Function


  Public Function GetExtension(ByVal extID As String) As Extension

    Dim ext As Extension = Nothing

    If Not Extensions.TryGetValue(extID, ext) Then
      ext = Extension.Load(extID)
      Extensions(extID) = ext
    End If

    Return ext

  End Function


  Private ReadOnly Columns As New Dictionary(Of String, ExtensionColumn)(StringComparer.OrdinalIgnoreCase)

  Public Function GetExtensionColumn(ByVal id As String) As ExtensionColumn

    Dim col As ExtensionColumn = Nothing

    If Not Columns.TryGetValue(id, col) Then
      col = ExtensionColumn.Load(id)
      Columns(id) = col
    End If

    Return col

  End Function


  Public Function GetExtensionColumn(ByVal extID As String, ByVal colID As String) As ExtensionColumn

    Dim col As ExtensionColumn = Nothing
    ' Composite keys such as "12:Price" share the dictionary with the single-id keys of the other
    ' overload.
    Dim id As String = String.Format("{0}:{1}", extID, colID)

    If Not Columns.TryGetValue(id, col) Then
      col = ExtensionColumn.Load(extID, colID)
      Columns(id) = col
    End If

    Return col

  End Function


  Private ReadOnly ListItems As New Dictionary(Of String, SelectionListItem)(StringComparer.OrdinalIgnoreCase)

  Public Function GetListItem(ByVal itemID As Integer) As SelectionListItem

    Dim item As SelectionListItem = Nothing
    ' For example, item 3 is stored as "item:3", while GetListItem(3, "A") uses "3:A".
    Dim key As String = String.Format("item:{0}", itemID)

    If Not ListItems.TryGetValue(key, item) Then
      item = SelectionListItem.Load(itemID)
      ListItems(key) = item
    End If

    Return item

  End Function


  Public Function GetListItem(ByVal listID As Integer, ByVal itemID As String) As SelectionListItem

    Dim item As SelectionListItem = Nothing
    Dim key As String = String.Format("{0}:{1}", listID, itemID)

    If Not ListItems.TryGetValue(key, item) Then
      item = SelectionListItem.Load(listID, itemID)
      ListItems(key) = item
    End If

    Return item

  End Function

End Class
End Namespace
