' Element carrying the current key, stage and status nodes plus a list of decision nodes,
' serialized under the contract name ProcessDecisions.
Imports System.Runtime.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ProcessDecisions")>
    Public NotInheritable Class ProcessDecisionsDTO
        Inherits ElementDTO

        <DataMember()>
        Public Property CurrentKey As KeyNodeDTO

        <DataMember()>
        Public Property CurrentStage As StageNodeDTO

        <DataMember()>
        Public Property CurrentStatus As StatusNodeDTO

        <DataMember()>
        Public Property Decisions As DecisionNodeCollection


        ''' <summary>
        ''' Always reports False for IsCreatable, overriding the ElementDTO flag.
        ''' </summary>
        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
