' Carries a task's progress snapshot across the service boundary as a data contract, returned by
' the task status operation.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Tasks

    <DataContract(Namespace:=ServicesNamespace)>
    Public NotInheritable Class TaskStatusDTO

        <DataMember()>
        Public Property Alert As TaskAlertDTO

        <DataMember()>
        Public Property Complete As Boolean

        <DataMember()>
        Public Property Failed As Boolean

        <DataMember()>
        Public Property LastAction As String

        ''' <summary>
        ''' New instances start with empty collections rather than Nothing.
        ''' </summary>
        <DataMember()>
        Public Property Messages As New TaskMessageCollection

        <DataMember()>
        Public Property PercentComplete As Integer

        <DataMember()>
        Public Property Tags As New TagCollection

    End Class

End Namespace
