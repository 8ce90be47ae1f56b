' Shared base for task replies, holding per-conflict action enums and tag keys.
Namespace Resources
  Public MustInherit Class TaskReply

#Region " Constants "

    ''' <summary>
    ''' Overwrite takes Replace's value, 2, so the two names compare equal. Cancel is 0 and Skip is
    ''' 1.
    ''' </summary>
    Public Enum FileAction
      Cancel
      Skip
      Replace
      ' Other name that the callers use.
      Overwrite = Replace
    End Enum

    Public Enum FolderAction
      Cancel
      Skip
      Merge
    End Enum

    Public Const TAG_ACTION As String = "action"
    Public Const TAG_REPEAT As String = "repeat"


#End Region

    Protected Sub New()
    End Sub

  End Class

End Namespace
