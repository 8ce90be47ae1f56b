' Shared base for task alerts, holding an alert code enum and string tag keys.
Namespace Resources
  Public MustInherit Class TaskAlert

#Region " Constants "
    ''' <summary>
    ''' No member has value 0, so a default Code matches no name.
    ''' </summary>
    Public Enum Code
      DuplicateFile = 1
      DuplicateFolder = 2
    End Enum

    Public Const TAG_SOURCE_PATH As String = "sourcepath"
    Public Const TAG_TARGET_PATH As String = "targetpath"
    Public Const TAG_NAME As String = "name"
#End Region

    Protected Sub New()
    End Sub

  End Class

End Namespace
