' Plain data classes with no logic describe a process graph of keys, stages, statuses and
' decisions; a decision links to a target stage and status, and stages and statuses each hold a
' collection of decisions.
Namespace Process
    Public Class BaseNodeUIO

        Public Property Id As Integer
        Public Property Icon As String
        Public Property Name As String
        Public Property Description As String

    End Class

    Public Class KeyNodeUIO
        Inherits BaseNodeUIO

        Public Property Visited As Boolean

    End Class


    Public Class KeyNodeCollectionUIO
        Inherits List(Of KeyNodeUIO)

    End Class

    ''' <summary>
    ''' StageId, TargetStage and TargetStatus are set independently, so nothing here keeps StageId
    ''' equal to any stage's Id.
    ''' </summary>
    Public NotInheritable Class DecisionNodeUIO
        Inherits BaseNodeUIO

        Public Property StageId As Integer
        Public Property TargetStage As StageNodeUIO
        Public Property TargetStatus As StatusNodeUIO

    End Class

    Public Class DecisionNodeCollectionUIO
        Inherits List(Of DecisionNodeUIO)

    End Class

    Public Class StageNodeUIO
        Inherits BaseNodeUIO

        Public Property KeyId As Integer
        Public Property Visited As Boolean
        ''' <summary>
        ''' Decisions is Nothing until assigned, so callers must check it before iterating.
        ''' </summary>
        Public Property Decisions As DecisionNodeCollectionUIO

    End Class

    Public Class StageNodeCollectionUIO
        Inherits List(Of StageNodeUIO)

    End Class

    Public Class StatusNodeUIO
        Inherits BaseNodeUIO

        Public Property KeyID As Integer
        Public Property Visited As Boolean
        Public Property Decisions As DecisionNodeCollectionUIO

    End Class
End Namespace
