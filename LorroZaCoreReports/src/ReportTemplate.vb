' Keeps a stored report template: the template file's bytes in a blob, plus the name of the report
' class that handles it. The shared constructor fills a case-insensitive extension-to-type map.
' The public constructor uses the file's extension to choose and record that class, and
' CreateReport later loads it by that name. The shared listing methods run a named query on the
' current session, then filter the results by enabled flag, entity type or XML class.
Imports System.IO
Imports System.Reflection
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Public Class ReportTemplate
    Inherits ElementBase(Of ReportTemplate, Integer)

    ''' <summary>
    ''' Lookups ignore case, so ".DOCX" and ".docx" find the same report type.
    ''' </summary>
    Private Shared ReadOnly ExtMap As Dictionary(Of String, Type) = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        Register({".docx"}, GetType(GenericWordReport))
        Register({".xlsx", ".xlsm"}, GetType(GenericExcelReport))
        Register({".xml"}, GetType(GenericXmlReport))
    End Sub

    Public Overridable Property EntityTypeID As Integer?
    Public Overridable Property IsEnabled As Boolean
    Public Overridable ReadOnly Property IsHTML As Boolean
        Get
            ' True for templates whose recorded class is the XML report type, which happens only
            ' for ".xml" files.
            Return ClassName.Contains("GenericXmlReport")
        End Get
    End Property
    Public Overridable Property TemplateName As String
    Protected Overridable Property Blob As Resources.Blob
    Protected Overridable Property ClassName As String

    Protected Sub New()
        'ctor for Nhibernate.
    End Sub

    Public Sub New(fileName As String, name As String, Optional desc As String = Nothing)
        MyBase.New(name, desc)

        If fileName Is Nothing Then Throw New ArgumentNullException("fileName")

        SetClassName(fileName)
        TemplateName = Path.GetFileName(fileName)
    End Sub

    Public Overridable Function CreateReport() As IReport
        ' Resolves the recorded class name and calls its public or non-public instance constructor
        ' that takes one ReportTemplate, passing this template to it.
        Return DirectCast(Type.GetType(ClassName).GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(ReportTemplate)}, Nothing).Invoke({Me}), IReport)
    End Function

    Public Overridable Function GetMimeType() As String
        ' A name with no extension gives an empty string and so "application/octet-stream".
        ' Lower-casing sends "Book.XLSM" to the Excel type.
        Dim ext = If(Path.GetExtension(TemplateName), String.Empty).ToLowerInvariant()

        Select Case ext
            Case ".docx"
                Return "application/msword"
            Case ".xlsx", ".xlsm"
                Return "application/vnd.ms-excel"
            Case ".xml"
                Return "text/xml"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

    Public Overridable Function GetContent() As Byte()
        Return If(Blob Is Nothing, Nothing, Blob.Content)
    End Function

    Public Overridable Sub SetContent(content As Byte())
        ' Nothing deletes and drops the existing blob. Otherwise a new blob is created, or the
        ' existing blob's bytes are replaced, and only the replace case calls SetChanged.
        If content Is Nothing Then
            If Blob IsNot Nothing Then
                Blob.Delete()
                Blob = Nothing
            End If
        Else
            If Blob Is Nothing Then
                Blob = New Resources.Blob(content)
            Else
                Blob.Content = content
                SetChanged()
            End If
        End If
    End Sub

    Public Shared Sub DeleteByEntityType(entType As EntityType)
        If entType IsNot Nothing Then
            ' Matching templates are detached and disabled, not removed.
            For Each report In List(entType)
                report.EntityTypeID = Nothing
                report.IsEnabled = False
            Next
        End If
    End Sub

    Public Shared Function HasValidExtension(fileName As String) As Boolean
        Return ExtMap.ContainsKey(Path.GetExtension(fileName))
    End Function

    Public Shared Function List(entTypeID As Integer) As IEnumerable(Of ReportTemplate)
        ' Templates with no entity type apply to every entity type. For example, entTypeID 5
        ' returns enabled templates whose ID is 5 or Nothing.
        Return ListEnabled().Where(Function(report) If(report.EntityTypeID Is Nothing, True, report.EntityTypeID.Value = entTypeID))
    End Function

    Public Shared Function ListHTML() As IEnumerable(Of ReportTemplate)
        Return ListEnabled().Where(Function(report) report.IsHTML)
    End Function

#Region " Shared Members "

    Private Shared Function List() As IList(Of ReportTemplate)
        Return CurrentSession.GetQuery("ReportTemplate.List").List(Of ReportTemplate)()
    End Function

    Private Shared Function List(entType As EntityType) As IEnumerable(Of ReportTemplate)
        Return List().Where(Function(report) report.EntityTypeID = entType.Id)
    End Function

    Private Shared Function ListEnabled() As IEnumerable(Of ReportTemplate)
        Return List().Where(Function(report) report.IsEnabled)
    End Function

    Private Shared Sub Register(exts As IEnumerable(Of String), reportType As Type)
        For Each ext In exts
            ' Registering an extension again overwrites the earlier type.
            ExtMap(ext) = reportType
        Next
    End Sub

#End Region

#Region " Private Members "

    Private Sub SetClassName(fileName As String)
        Dim ext = Path.GetExtension(fileName)
        Dim reportType As Type = Nothing

        ' The extension includes its leading dot, so a file with no extension yields an empty
        ' string and is rejected.
        If Not ExtMap.TryGetValue(ext, reportType) Then
            Throw New NotSupportedException(String.Format("Report extension '{0}' is not supported!", ext))
        Else
            ' Stores "FullName, AssemblyName" so that Type.GetType can resolve the type from
            ' another assembly.
            ClassName = String.Format("{0}, {1}", reportType.FullName, reportType.Assembly.GetName().Name)
        End If
    End Sub

#End Region

End Class
