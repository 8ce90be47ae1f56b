' Builds a single XML configuration document by running a fixed series of scalar SQL calls through
' the injected delegate and concatenating the XML text they return inside a config root. Each
' section logs one progress message first. Entity types and resources are fetched in two stages:
' an index query lists the items, then further queries fetch each one. Resource folders are walked
' recursively. The concatenated text is parsed only at the end and is stamped with a version no
' lower than VER_MIN.
Imports System.Text

Namespace Configuration

  Public NotInheritable Class Exporter

    ''' <summary>
    ''' Progress sink, called once per section with a message ending in "...".
    ''' </summary>
    Private ReadOnly Log As Action(Of String)
    ''' <summary>
    ''' Runs one SQL statement and returns its single result. A Nothing result means that section
    ''' contributes nothing.
    ''' </summary>
    Private ReadOnly ExecuteScalar As Func(Of String, Object)

    Public Sub New(log As Action(Of String), executeScalar As Func(Of String, Object))
      Me.Log = log
      Me.ExecuteScalar = executeScalar
    End Sub

#Region "Constants"

    ''' <summary>
    ''' Matches the fifteen section exports that Export runs, each of which logs exactly one
    ''' progress message.
    ''' </summary>
    Public Const NUM_STEPS As Integer = 15
    ''' <summary>
    ''' The floor for the version attribute written onto the exported root.
    ''' </summary>
    Public Shared ReadOnly VER_MIN As System.Version = System.Version.Parse("6.1.1.24")

#End Region

#Region "Methods"

    ''' <summary>
    ''' Sections appear in the output in the order these calls are made.
    ''' </summary>
    Public Function Export() As XDocument

      Dim buf As StringBuilder = New StringBuilder

      buf.AppendLine("<config>")

      'export elements
      Me.ExportDocumentTypes(buf)
      Me.ExportEntityTypes(buf)
      Me.ExportExpressions(buf)
      Me.ExportExtensions(buf)
      Me.ExportGroups(buf)
      Me.ExportProcesses(buf)
      Me.ExportQueryTemplates(buf)
      Me.ExportReports(buf)
      Me.ExportResources(buf)
      Me.ExportRules(buf)
      Me.ExportSearchGroups(buf)
      Me.ExportSelectionLists(buf)
      Me.ExportSettings(buf)
      Me.ExportTags(buf)
      Me.ExportViews(buf)

      buf.AppendLine("</config>")

      ' Fragments are checked only here, so one malformed fragment makes Parse throw and no
      ' document is returned.
      Dim doc As XDocument = XDocument.Parse(buf.ToString)

      Dim ver As System.Version = Application.GetVersion(Nothing)
      ' An application version below the floor, for example 5.0, is replaced by VER_MIN, so the
      ' stamp is never lower than VER_MIN.
      If (ver < VER_MIN) Then ver = VER_MIN

      ' Sets the version attribute on the config root element through an XML axis property.
      doc.Root.@version = ver.ToString

      Return doc

    End Function

#Region "Document Types"

    Private Sub ExportDocumentTypes(buf As StringBuilder)

      Me.Log("Exporting Document Types ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportDocumentTypes]();")

    End Sub

#End Region

#Region "Entity Types"

    Private Sub ExportEntityTypes(buf As StringBuilder)

      Me.Log("Exporting Entity Types ...")

      ' The index is expected to hold type elements with an id attribute. Each id is then exported
      ' individually.
      Dim root As XElement = Me.GetXML("SELECT [dbo].[ExportEntityTypes]();")
      ' With no index result, the entTypes wrapper is omitted entirely rather than written empty.
      If (root IsNot Nothing) Then

        'initialize collections buffer
        Dim cbuf As New StringBuilder
        cbuf.AppendLine("<entTypes>")

        For Each t As XElement In root.<type>
          Me.ExportEntityType(cbuf, t)
        Next

        'terminate collections buffer and flush it against buf
        cbuf.AppendLine("</entTypes>")

        ' Per-type fragments are gathered in their own buffer so that the wrapper and contents are
        ' appended together.
        buf.Append(cbuf)

      End If

    End Sub

    Private Sub ExportEntityType(buf As StringBuilder, type As XElement)

      ' A missing or non-numeric id attribute makes Integer.Parse throw, which aborts the whole
      ' export.
      Dim id As Integer = Integer.Parse(type.@id)
      Dim sql As String = String.Format("SELECT [dbo].[ExportEntityType]({0});", id)
      Me.AppendXML(buf, sql)

    End Sub

#End Region

#Region "Expressions"

    Private Sub ExportExpressions(buf As StringBuilder)

      Me.Log("Exporting Expressions ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportExpressions]();")

    End Sub

#End Region

#Region "Extensions"

    Private Sub ExportExtensions(buf As StringBuilder)

      Me.Log("Exporting Extensions ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportExtensions]();")

    End Sub

#End Region

#Region "Security Groups"

    Private Sub ExportGroups(buf As StringBuilder)

      Me.Log("Exporting Security Groups ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportGroups]();")

    End Sub

#End Region

#Region "Processes"

    Private Sub ExportProcesses(buf As StringBuilder)

      Me.Log("Exporting Processes ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportProcesses]();")

    End Sub

#End Region

#Region "Query Templates"

    Private Sub ExportQueryTemplates(buf As StringBuilder)

      Me.Log("Exporting Query Templates ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportQueryTemplates]();")

    End Sub

#End Region
#Region "Reports"

    Private Sub ExportReports(buf As StringBuilder)

      Me.Log("Exporting Reports ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportReports]();")

    End Sub

#End Region

#Region "Resources"

    Private Sub ExportResources(buf As StringBuilder)

      Me.Log("Exporting Resources ...")

      ' The NULL argument requests top-level folders. Files are exported separately below.
      Dim root As XElement = Me.GetXML("SELECT [dbo].[ExportResourceFolders](NULL);")
      If (root IsNot Nothing) Then

        'initialize collections buffer
        Dim cbuf As New StringBuilder
        cbuf.AppendLine("<resources>")

        'export top-level resource files
        Me.ExportResourceFiles(cbuf, Nothing)

        'export top-level resource folders
        Me.ExportResourceFolders(cbuf, Nothing, root)

        'terminate collections buffer and flush it against buf
        cbuf.AppendLine("</resources>")
        buf.Append(cbuf)

      End If

    End Sub

    Private Sub ExportResourceFiles(buf As StringBuilder, parentID As Nullable(Of Guid))

      ' Builds the SQL argument: Nothing gives the literal NULL, and a value gives the GUID in
      ' single quotes. For example, Nothing yields "SELECT [dbo].[ExportResourceFiles](NULL);".
      Dim pid As String = If(parentID.HasValue, String.Format("'{0}'", parentID.Value), "NULL")
      Dim sql As String = String.Format("SELECT [dbo].[ExportResourceFiles]({0});", pid)
      Me.AppendXML(buf, sql)

    End Sub

    Private Sub ExportResourceFolders(buf As StringBuilder, parentID As Nullable(Of Guid), parent As XElement)

      ' Depth-first walk over the folder elements of the index: each folder opens an element,
      ' emits its files, recurses into its own folder children, then closes.
      For Each e As XElement In parent.<folder>

        Dim id As Guid = Guid.Parse(e.@id)
        Dim name As String = e.@name

        ' Escape replaces XML-special characters, so a name like A & B is written as A &amp; B
        ' inside the attribute.
        buf.AppendLine(String.Format("<folder name=""{0}"">", System.Security.SecurityElement.Escape(name)))

        'nested resource files
        Me.ExportResourceFiles(buf, id)

        'nested resource folders
        Me.ExportResourceFolders(buf, id, e)

        buf.AppendLine("</folder>")

      Next

    End Sub

#End Region

#Region "Rules"

    Private Sub ExportRules(buf As StringBuilder)

      Me.Log("Exporting Rules ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportRules]();")

    End Sub

#End Region

#Region "Search Groups"

    Private Sub ExportSearchGroups(buf As StringBuilder)

      Me.Log("Exporting Search Groups ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportSearchGroups]();")

    End Sub

#End Region

#Region "Selection Lists"

    Private Sub ExportSelectionLists(buf As StringBuilder)

      Me.Log("Exporting Selection Lists ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportSelectionLists]();")

    End Sub

#End Region

#Region "Settings"

    Private Sub ExportSettings(buf As StringBuilder)

      Me.Log("Exporting System Settings ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportSettings]();")

    End Sub

#End Region

#Region "Tags"

    Private Sub ExportTags(buf As StringBuilder)

      Me.Log("Exporting Tags ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportTags]();")

    End Sub

#End Region

#Region "Views"

    Private Sub ExportViews(buf As StringBuilder)

      Me.Log("Exporting Views ...")
      Me.AppendXML(buf, "SELECT [dbo].[ExportViews]();")

    End Sub

#End Region

#Region "Utilities"

    Private Sub AppendXML(buf As StringBuilder, sql As String)

      ' A Nothing result is skipped silently, so the section is simply absent from the output.
      Dim xml As Object = Me.ExecuteScalar(sql)
      If (xml IsNot Nothing) Then
        ' Append(Object) writes the result's text form. A newline follows it to separate
        ' fragments.
        buf.Append(xml)
        buf.AppendLine()
      End If

    End Sub

    Private Function GetXML(sql As String) As XElement

      Dim xml As Object = Me.ExecuteScalar(sql)
      If (xml Is Nothing) Then Return Nothing

      ' Unlike AppendXML, this parses immediately and throws on malformed XML. Only the root
      ' element is returned to callers.
      Dim doc As XDocument = XDocument.Parse(CStr(xml))
      Return doc.Root

    End Function

#End Region

#End Region

  End Class

End Namespace
