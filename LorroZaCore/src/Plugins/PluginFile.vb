' Stores a file that belongs to a plugin, identified by the plugin's Guid plus a file type,
' optional subtype and file name. The file body lives in a separate Blob object whose lifetime
' SetContent manages, and the string and XML accessors are layered over the byte-level GetContent
' and SetContent pair. Metadata is a second, independent byte field with its own string and XML
' accessors. The shared members run named queries bound to the parameters id, type, subType and
' name, and the DeleteFiles and LoadFiles overloads are built on the matching List overload, so
' they act on exactly what it returns.
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Resources
Imports System.Text
Imports System.Xml.Linq

Namespace Plugins

    Public Class PluginFile
        Inherits AuditInfoBase(Of PluginFile, Guid)

        Public Overridable Property PluginID As Guid
            Get
                Return _PluginID
            End Get
            Set(value As Guid)
                _PluginID = value
            End Set
        End Property
        Private _PluginID As Guid

        Public Overridable Property FileName As String
            Get
                Return _FileName
            End Get
            Set(value As String)
                _FileName = value
            End Set
        End Property
        Private _FileName As String

        Public Overridable Property FileType As String
            Get
                Return _FileType
            End Get
            Set(value As String)
                _FileType = value
            End Set
        End Property
        Private _FileType As String

        Public Overridable Property SubType As String
            Get
                Return _SubType
            End Get
            Set(value As String)
                _SubType = value
            End Set
        End Property
        Private _SubType As String

        Protected Overridable Property Blob As Blob
            Get
                Return _Blob
            End Get
            Set(value As Blob)
                _Blob = value
            End Set
        End Property
        Private _Blob As Blob

        Protected Overridable Property Metadata As Byte()
            Get
                Return _Metadata
            End Get
            Set(value As Byte())
                _Metadata = value
            End Set
        End Property
        Private _Metadata As Byte()

        ''' <summary>
        ''' Leaves every field unset; the public constructor performs no validation either, so any
        ''' values, including Nothing, are accepted.
        ''' </summary>
        Protected Sub New()
        End Sub

        Public Sub New(pluginID As Guid, fileName As String, fileType As String, Optional subType As String = Nothing)
            Me.PluginID = pluginID
            Me.FileName = fileName
            Me.FileType = fileType
            Me.SubType = subType
        End Sub

        Public Overridable Function GetContent() As Byte()
            ' A file with no Blob reports Nothing, not an empty array.
            If Blob Is Nothing Then Return Nothing
            Return Blob.Content
        End Function

        Public Overridable Sub SetContent(content As Byte())
            ' Nothing removes the body: an existing Blob is deleted and the reference cleared, and
            ' with no Blob there is nothing to do.
            If content Is Nothing Then
                If Blob IsNot Nothing Then
                    Blob.Delete()
                    Blob = Nothing
                End If
            ElseIf Blob Is Nothing Then
                ' The first content set creates a new Blob holding the bytes.
                Blob = New Blob(content)
            Else
                ' An existing Blob is reused and its content replaced in place; the Blob reference
                ' stays the same in this branch, and SetChanged is called explicitly.
                Blob.Content = content
                SetChanged()
            End If
        End Sub

        Public Overridable Function GetStringContent() As String
            Dim content As Byte() = GetContent()
            ' Passes Nothing through, so callers can tell missing content from empty text;
            ' GetMetadata instead returns an empty string when nothing is stored.
            If content Is Nothing Then Return Nothing
            Return TextEncoding.UTF8.GetString(content)
        End Function

        Public Overridable Sub SetStringContent(content As String)
            ' Blank text deletes the body through SetContent(Nothing) instead of storing an empty
            ' Blob.
            If String.IsNullOrWhiteSpace(content) Then
                SetContent(Nothing)
            Else
                SetContent(TextEncoding.UTF8.GetBytes(content))
            End If
        End Sub

        Public Overridable Function GetDocument() As XDocument
            Dim content As String = GetStringContent()
            ' Missing content gives Nothing, while content that is not well-formed XML makes
            ' XDocument.Parse throw.
            If content Is Nothing Then Return Nothing
            Return XDocument.Parse(content)
        End Function

        Public Overridable Function GetMetadata() As String
            ' Absent metadata reads back as an empty string, not Nothing.
            If Metadata Is Nothing Then Return String.Empty
            Return TextEncoding.UTF8.GetString(Metadata)
        End Function

        Public Overridable Sub SetMetadata(value As String)
            ' Whitespace-only metadata is stored as Nothing.
            If String.IsNullOrWhiteSpace(value) Then
                Metadata = Nothing
            Else
                Metadata = TextEncoding.UTF8.GetBytes(value)
            End If
        End Sub

        Public Overridable Function GetMetadataXML() As XDocument
            Dim content As String = GetMetadata()
            ' Tests for blank text rather than Nothing, because GetMetadata returns an empty
            ' string when metadata is absent.
            If String.IsNullOrWhiteSpace(content) Then Return Nothing
            Return XDocument.Parse(content)
        End Function

        Public Overridable Sub SetMetadataXML(doc As XDocument)
            ' DisableFormatting writes the XML without added indentation or line breaks, keeping
            ' the stored bytes compact; the document must not be Nothing.
            SetMetadata(doc.ToString(SaveOptions.DisableFormatting))
        End Sub

        Public Overridable Sub SetMetadataXML(root As XElement)
            ' Stores a bare element with the same compact formatting; the element must not be
            ' Nothing.
            SetMetadata(root.ToString(SaveOptions.DisableFormatting))
        End Sub

        Public Shared Sub DeleteFiles(pluginID As Guid, fileType As String)
            ' Loads the matching files first, then deletes each one through its own Delete call.
            For Each file As PluginFile In List(pluginID, fileType)
                file.Delete()
            Next
        End Sub

        Public Shared Sub DeleteFiles(pluginID As Guid, fileType As String, subType As String)
            For Each file As PluginFile In List(pluginID, fileType, subType)
                file.Delete()
            Next
        End Sub

        Public Shared Function Count(pluginID As Guid, fileType As String) As Int64
            Return GetQuery("PluginFile.Count") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .Count()
        End Function

        Public Shared Function Count(pluginID As Guid, fileType As String, subType As String) As Int64
            Return GetQuery("PluginFile.Count.SubType") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .SetString("subType", subType) _
                .Count()
        End Function

        Public Shared Function Exists(pluginID As Guid, fileType As String, fileName As String) As Boolean
            Return GetQuery("PluginFile.Exists") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .SetString("name", fileName) _
                .Exists()
        End Function

        Public Shared Function Exists(pluginID As Guid, fileType As String, subType As String, fileName As String) As Boolean
            Return GetQuery("PluginFile.Exists.SubType") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .SetString("subType", subType) _
                .SetString("name", fileName) _
                .Exists()
        End Function

        Public Shared Function List(pluginID As Guid, fileType As String) As IEnumerable(Of PluginFile)
            Return GetQuery("PluginFile.List") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .List(Of PluginFile)()
        End Function

        Public Shared Function List(pluginID As Guid, fileType As String, subType As String) As IEnumerable(Of PluginFile)
            Return GetQuery("PluginFile.List.SubType") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .SetString("subType", subType) _
                .List(Of PluginFile)()
        End Function

        ''' <summary>
        ''' First takes the first row the named query yields, so when several files share the type,
        ''' which one comes back depends on that query.
        ''' </summary>
        Public Shared Function Load(pluginID As Guid, fileType As String) As PluginFile
            Return GetQuery("PluginFile.Load") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .First(Of PluginFile)()
        End Function

        Public Shared Function Load(pluginID As Guid, fileType As String, subType As String) As PluginFile
            Return GetQuery("PluginFile.Load.SubType") _
                .SetGuid("id", pluginID) _
                .SetString("type", fileType) _
                .SetString("subType", subType) _
                .First(Of PluginFile)()
        End Function

        Public Shared Function LoadFiles(pluginID As Guid, fileType As String, fileIDs As Generic.ISet(Of Guid)) As Generic.List(Of PluginFile)
            ' An empty fileIDs set means no ID filter, so every listed file is returned; with
            ' files A, B and C listed and fileIDs = {B}, only B comes back. The set must not be
            ' Nothing, since its Count is read. Filtering happens in memory after the whole list
            ' is loaded, and ToList materialises the result once.
            Return List(pluginID, fileType) _
                .Where(Function(file) fileIDs.Count = 0 OrElse fileIDs.Contains(file.Id)) _
                .ToList()
        End Function

        Public Shared Function LoadFiles(pluginID As Guid, fileType As String, subType As String, fileIDs As Generic.ISet(Of Guid)) As Generic.List(Of PluginFile)
            ' Same ID rule as the two-argument overload, applied to the subtype-filtered list.
            Return List(pluginID, fileType, subType) _
                .Where(Function(file) fileIDs.Count = 0 OrElse fileIDs.Contains(file.Id)) _
                .ToList()
        End Function

    End Class

End Namespace
