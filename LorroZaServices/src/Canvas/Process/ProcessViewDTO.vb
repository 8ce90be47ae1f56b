' Element describing a process view: four Boolean switches for showing keys, stages and their
' visited entries, the current key, stage and status, and full key and stage lists, serialized
' under the contract name ProcessView.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports Sydatra.Services

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ProcessView")>
    Public NotInheritable Class ProcessViewDTO
        Inherits ElementDTO


        <DataMember()>
        Public Property ShowKeys As Boolean

        <DataMember()>
        Public Property ShowStages As Boolean

        <DataMember()>
        Public Property ShowVisitedKeys As Boolean

        <DataMember()>
        Public Property ShowVisitedStages As Boolean

        <DataMember()>
        Public Property CurrentKey As KeyNodeDTO

        <DataMember()>
        Public Property CurrentStage As StageNodeDTO

        <DataMember()>
        Public Property CurrentStatus As StatusNodeDTO

        <DataMember()>
        Public Property Keys As KeyNodeCollection


        <DataMember()>
        Public Property Stages As StageNodeCollection

        ''' <summary>
        ''' Nested Error enum with the single member NoShow, reached as ProcessViewDTO.Error.NoShow.
        ''' </summary>
        Public Enum [Error]
            NoShow
        End Enum

    End Class
End Namespace
