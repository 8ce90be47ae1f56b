' Extends ProcessNodeUIO with decision data: expression, tag changes, target stage and new status,
' each with display name and icon.
Namespace Process

  Public NotInheritable Class ProcessDecisionUIO

    Inherits ProcessNodeUIO

    Public Property EntityTypeId As Integer

    Public Property ExpressionId As Guid?

    Public Property ExpressionName As String

    Public Property IsAdminOnly As Boolean

    Public Property TagsAdded As StringCollectionUIO

    Public Property TagsRemoved As StringCollectionUIO

    Public Property TargetKeyIcon As String

    Public Property TargetKeyName As String

    ''' <summary>
    ''' Nullable, as are ExpressionId and NewStatusId, so a decision may leave these unset.
    ''' </summary>
    Public Property TargetStageId As Integer?

    Public Property TargetStageName As String

    Public Property TargetStages As TargetStageCollectionUIO

    Public Property NewStatusIcon As String

    Public Property NewStatusId As Integer?

    Public Property NewStatusName As String

  End Class

End Namespace
