' Imports report templates from the reports section of the import XML, one template per report
' element. Import opens a fresh DataSession for each element, so each report is built and
' persisted on its own. ImportReport reads the flags, the type and an optional entity type, then
' either a rule script or a base64 template body, and finally maps the legacy id to the new store
' id.
Imports LorroZa.Core
Imports LorroZa.Core.Reports
Imports LorroZa.Services.Reports
Imports System.IO
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Sydatra.Data

Namespace Handlers
    Friend NotInheritable Class ReportHandler : Inherits ImportHandler

#Region " Constructors "

        Friend Sub New(ByVal task As ImportTask)
            MyBase.New(task)
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Passes the Report_Template query and message to the base PreImportCheck before any
        ''' report is written.
        ''' </summary>
        Friend Overrides Sub PreImport(ByVal root As XElement)
            PreImportCheck("SELECT * FROM [dbo].[Report_Template]", "Found Reports.")
        End Sub

        Friend Overrides Sub Import(ByVal root As XElement)
            ' Any() keeps the info message from being logged when the file holds no reports.
            If root.<reports>.<report>.Any() Then
                AddInfo("Importing Reports ...")

                For Each e In root.<reports>.<report>
                    Using New DataSession()
                        Me.ImportReport(e)
                    End Using
                Next
            End If
        End Sub

        Private Sub ImportReport(ByVal e As XElement)
            Dim name As String = GetString(e.<name>)
            Dim desc As String = GetString(e.<desc>)
            Me.SetAction("Creating Report: {0} ...", name)

            Dim report As New ReportTemplate(name, desc)
            ' A missing enabled or themed attribute defaults to False.
            report.IsEnabled = ParseBoolean(e.@enabled, False)
            report.IsThemed = ParseBoolean(e.@themed, False)
            report.ReportType = Me.GetReportType(e.@type)

            ' Entity Type.
            If e.@et IsNot Nothing Then
                Dim typeCode As Integer = Integer.Parse(e.@et)
                Dim entityType As EntityType = Task.LoadEntityType(typeCode)
                report.EntityTypeID = entityType.Id
            End If

            ' Rules reports take their body from a rule script, and every other type takes a
            ' template file name and blob.
            If report.ReportType = ReportType.Rules Then

                ' Load the script from the import ID reference.
                Dim scriptID As Guid
                ' An absent or malformed script GUID leaves Script unset instead of failing the
                ' import.
                If Guid.TryParse(e.@script, scriptID) Then
                    report.Script = Me.Task.LoadRuleScript(scriptID, True)
                End If

            Else

                ' Retrieve report template name and content.
                report.TemplateName = GetString(e.<file>)
                Dim value As String = GetString(e.<blob>)
                ' Content is set only when a blob element exists, and its base64 text is decoded
                ' to raw bytes.
                If value IsNot Nothing Then
                    Dim data As Byte() = System.Convert.FromBase64String(value)
                    report.SetContent(data)
                End If
            End If

            ' Persist runs before the mapping, so report.Id is read after the save.
            report.Persist()

            ' Create an ID mapping for the Legacy import file and the new data
            ' store ID.
            Dim id As Integer = Integer.Parse(e.@id)
            Task.RegisterID(Of ReportTemplate)(id, report.Id)
        End Sub

        ''' <summary>
        ''' A missing or non-numeric value such as "abc" yields Compiled, while any integer is cast
        ''' as it stands.
        ''' </summary>
        Private Function GetReportType(ByVal text As String) As ReportType
            Dim value As Integer
            If Not Integer.TryParse(text, value) Then Return ReportType.Compiled

            Return CType(value, ReportType)
        End Function

#End Region

    End Class
End Namespace
