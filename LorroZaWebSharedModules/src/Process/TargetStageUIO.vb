' Pairs a stage id and name with its key's name and icon.
Namespace Process

  Public Class TargetStageUIO

    Public Property KeyIcon As String

    Public Property KeyName As String

    Public Property StageID As Integer

    Public Property StageName As String

  End Class

End Namespace
