' Carries a job's run history and its trigger times to clients, with the triggers held as plain
' Date values in named list subclasses.
Namespace Jobs

  ''' <summary>
  ''' Job Info for clients
  ''' </summary>
  Public NotInheritable Class JobInfoUIO

    Public Property History As JobHistoryCollectionUIO

    Public Property Triggers As JobTriggerCollectionUIO

  End Class

  Public NotInheritable Class JobHistoryCollectionUIO
    Inherits List(Of JobHistoryUIO)

  End Class

  Public NotInheritable Class JobTriggerCollectionUIO
    Inherits List(Of Date)

  End Class

End Namespace
