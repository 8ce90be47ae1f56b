' Validates a report's name and description, trimming each and writing the cleaned values back
' onto the DTO; a broken rule raises a ServiceException carrying a report error code.
Imports Sydatra.Server.Services
Imports LorroZa.Services.Reports

Namespace Services.Reports
    Friend NotInheritable Class ReportValidator

#Region " Members "

        Friend Shared Sub Validate(ByVal report As ReportDTO)
            report.Name = ValidateName(report.Name)
            report.Description = ValidateDescription(report.Description)
        End Sub

        Friend Shared Function ValidateName(ByVal name As String) As String
            'Name is required
            If String.IsNullOrWhiteSpace(name) Then
                Throw New ServiceException(ReportErrorCode.InvalidName, "Name is required.")
            End If
            name = name.Trim()
            ' Length is checked after trimming, so "  abc  " passes as "abc", while 256 trimmed
            ' characters fail.
            If name.Length > 255 Then
                Throw New ServiceException(ReportErrorCode.InvalidName, "Name must not be more than {0} characters.", 255)
            End If
            Return name
        End Function

        Friend Shared Function ValidateDescription(ByVal desc As String) As String
            ' The description is optional: null, empty or whitespace-only input is stored as
            ' Nothing rather than rejected.
            If String.IsNullOrWhiteSpace(desc) Then Return Nothing
            desc = desc.Trim()
            If desc.Length > 1000 Then
                Throw New ServiceException(ReportErrorCode.InvalidDescription, "Description must not be more than {0} characters.", 1000)
            End If
            Return desc
        End Function

#End Region

    End Class
End Namespace
