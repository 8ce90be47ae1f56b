Imports System.Runtime.Serialization



Namespace Settings


#Region " Allowed Users "

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class AllowedUserDTO

        <DataMember>
        Public Property ID As Integer

        <DataMember>
        Public Property Name As String

        <DataMember>
        Public Property DisplayName As String

        <DataMember>
        Public Property IsAdministrator As Boolean

    End Class

    ''' <summary>
    ''' ItemName makes each entry serialize as a User element.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="User")>
    Public NotInheritable Class AllowedUserCollection
        Inherits List(Of AllowedUserDTO)

    End Class

#End Region

#Region " Schedule Request "

    ''' <summary>
    ''' StartAt may be Nothing; WarningMins is a plain Integer with no range check in this type.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public Class ScheduleRequest

        <DataMember>
        Public Property StartAt As DateTime?

        <DataMember>
        Public Property WarningMins As Integer

    End Class

#End Region

#Region " MaintenanceMode DTO "

    ''' <summary>
    ''' The wire name comes from the class name as spelled here, so renaming the class changes the
    ''' contract. The Users initializer does not run on deserialization, so Users can be Nothing
    ''' when the message omits it.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class MaintenaceSettingsDTO


        ''' <summary>
        '''     Users allowed access to the api during maintenance
        ''' </summary>
        <DataMember>
        Public Property Users As New AllowedUserCollection

        ''' <summary>
        '''     Date to start maintenance mode
        ''' </summary>
        <DataMember>
        Public Property StartAt As DateTime?

        ''' <summary>
        '''     The custom message to display during maintenance mode 
        ''' </summary>
        <DataMember>
        Public Property Message As String

        ''' <summary>
        '''     The default message to display during maintenance mode 
        ''' </summary>
        <DataMember>
        Public Property DefaultMessage As String

    End Class

#End Region

End Namespace
