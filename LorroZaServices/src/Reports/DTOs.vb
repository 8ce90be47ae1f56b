Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections


Namespace Reports

    ''' <summary>
    ''' Content holds the whole exported file in memory as a byte array, so message size grows with
    ''' the report.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Export"), HasNotLogged()>
    Public NotInheritable Class ExportDTO
        ''' <summary>
        ''' Gets or sets the filename of the exported report.
        ''' </summary>
        <DataMember()>
        Public Property FileName As String

        ''' <summary>
        ''' Gets or sets the mime type of the exported report.
        ''' </summary>
        <DataMember()>
        Public Property MimeType As String

        ''' <summary>
        ''' Gets or sets the content of the export.
        ''' </summary>
        <DataMember(), NotLogged()>
        Public Property Content As Byte()

    End Class

    ''' <summary>
    ''' On construction ReportIDs starts empty, not Nothing. A deserialized instance whose message
    ''' omits the list gets Nothing, because initializers do not run then.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class DeleteRequest
        ''' <summary>
        ''' Gets or sets the list of Report IDs of the reports to delete.
        ''' </summary>
        <DataMember()>
        Public Property ReportIDs As IntegerCollection = New IntegerCollection

        ''' <summary>
        ''' Needed because declaring the other constructor removes the implicit parameterless one.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Relies on VB running the property initializer before the constructor body, so ReportIDs
        ''' already exists here.
        ''' </summary>
        Public Sub New(ids As IEnumerable(Of Integer))
            Me.ReportIDs.AddRange(ids)
        End Sub
    End Class


    ''' <summary>
    ''' Adds the report name, themed flag and tagged single values to the shared export response.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class ExportReportResponse
        Inherits Sydatra.Services.Contracts.ExportResponse

        ''' <summary>
        ''' Gets or sets the name of the exported report.
        ''' </summary>
        <DataMember()>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets whether the exported report is themed.
        ''' </summary>
        <DataMember()>
        Public Property IsThemed As Boolean

        ''' <summary>
        ''' Gets or sets the collection of single values mapped according to arbitrary tag
        ''' </summary>
        <DataMember()>
        Public Property Values As Canvas.Common.ReportValueCollection

    End Class

    ''' <summary>
    ''' ReportID and EntityID are nullable, so an omitted ID stays distinct from an ID of 0.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class ExportReportRequest

        ''' <summary>
        ''' Gets or sets the ID of the report to export.
        ''' </summary>
        <DataMember()>
        Public Property ReportID As Integer?

        ''' <summary>
        ''' Gets or sets the ID of the entity to use when building the report.
        ''' </summary>
        <DataMember()>
        Public Property EntityID As Integer?

        ''' <summary>
        ''' Gets or sets whether the system will use canvas in original local lang in export.
        ''' </summary>
        <DataMember()>
        Public Property OnlyHTML As Boolean

        ''' <summary>
        ''' Gets or sets the runtime report values.
        ''' </summary>
        <DataMember()>
        Public Property Values As Rules.ContextValueCollection

    End Class


    ''' <summary>
    ''' The wire names Reports and Report are fixed here, so renaming the class leaves the message
    ''' format unchanged.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="Reports", ItemName:="Report")>
    Public NotInheritable Class ReportCollection
        Inherits List(Of ReportDTO)

    End Class

    ''' <summary>
    ''' FromCanvas has no initializer and is Nothing unless assigned.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class ReportReferencesDTO
        ''' <summary>
        ''' The canvas references that are shared with the report.
        ''' </summary>
        <DataMember()>
        Public Property FromCanvas As Canvas.CanvasReferenceCollection
    End Class


End Namespace
