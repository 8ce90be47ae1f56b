' Payload kinds an event data record can carry, stored as 0 to 2.
Namespace Events

    Public Enum EventDataType
        Custom = 0
        DecisionTree = 1
        ReportSnapshot = 2
    End Enum

End Namespace
