' Describes a license as HTML content plus a list of properties. Each property has an ID, name,
' value, category and description.
Imports System.Web.Mvc

Namespace Licensing

    Public Class LicenseUIO

        <AllowHtml>
        Public Property Content As String
        ''' <summary>
        ''' Not initialized, so it is Nothing until it is set. LicensePropertiesFeature iterates it
        ''' without checking for Nothing.
        ''' </summary>
        Public Property Properties As LicensePropertiesUIO

    End Class

    Public NotInheritable Class LicensePropertyUIO

        Public Property ID As String
        Public Property Name As String
        Public Property Value As String
        Public Property Category As String
        Public Property Description As String

    End Class

    ''' <summary>
    ''' A sealed, named list of LicensePropertyUIO that adds no members.
    ''' </summary>
    Public NotInheritable Class LicensePropertiesUIO
        Inherits List(Of LicensePropertyUIO)

    End Class

End Namespace
