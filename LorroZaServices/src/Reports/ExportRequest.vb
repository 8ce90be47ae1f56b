Imports System.Runtime.Serialization

Namespace Reports

    ''' <summary>
    ''' A <see cref="T:System.Runtime.Serialization.DataContract">DataContract</see> that contains the data required to export a list of records
    ''' from the system.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class ExportRequest

        ''' <summary>The identifier of the entity from which the data comes.</summary>
        <DataMember()>
        Public Property EntityId() As Integer?

        ''' <summary>The id of the report that was used to produce this list of data.</summary>
        <DataMember()>
        Public Property ReportId() As Integer?

    End Class

End Namespace
