' Tree of folders and files persisted as entities. Each file keeps its bytes in a Blob and takes
' its FileType from the extension of its name. CreateFile and CreateFolder set IsFolder and Parent
' before calling SetName, so folders skip the extension rule. Content goes through the entity
' (GetContent and SetContent, plus their string forms) or is streamed straight to the database
' with ReadFrom and WriteTo. Paths, ancestry and child lists come from named queries, where a
' missing or empty parent Guid stands for the root level.
Imports LorroZa.Core.Files
Imports System.IO
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports NHibernate

Namespace Resources
Public Class Resource
	Inherits AuditInfoBase(Of Resource, Guid)
	
#Region "Constants"
    ''' <summary>
    ''' The comparison ignores case, so ".HTML" and ".Json" count as text. IsTextFile and
    ''' IsTextExtension both read this set.
    ''' </summary>
    Private Shared ReadOnly TextExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".css",
        ".htm",
        ".html",
        ".js",
        ".json",
		".txt",
        ".xml"
    }
#End Region
	
#Region "Properties"
    Private _name As String
    Public Overridable Property Name As String
        Get
            Return Me._name
        End Get
        Protected Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    Private _desc As String
    Public Overridable Property Description As String
        Get
            ' Whitespace-only stored text reads back as Nothing.
            Return If(String.IsNullOrWhiteSpace(Me._desc), Nothing, Me._desc)
        End Get
        Set(ByVal value As String)
            Me._desc = value.TrimOrNull()
        End Set
    End Property

	Public Overridable Property IsFolder As Boolean
	Public Overridable Property IsStatic As Boolean
	Public Overridable Property Parent As Resource

	Protected Overridable Property Blob As Blob
	Protected Overridable Property FileType As Files.FileType
#End Region
	
#Region "Cached Properties"
	Public Overridable ReadOnly Property Extension As String
		Get
			Return Me.FileType?.Extension
		End Get
	End Property
	Public Overridable ReadOnly Property IsFile As Boolean
		Get
			Return Not Me.IsFolder
		End Get
	End Property
	Public Overridable ReadOnly Property IsDynamic As Boolean
		Get
			' For example, a ".css" file with IsStatic False is dynamic, while a ".png" file never
			' is.
			Return Me.IsTextFile AndAlso (Not Me.IsStatic)
		End Get
	End Property
	Public Overridable ReadOnly Property IsTextFile As Boolean
		Get
			Return Resource.TextExtensions.Contains(Me.Extension)
		End Get
	End Property
	Public Overridable ReadOnly Property MimeType As String
		Get
			Return Me.FileType?.MimeType
		End Get
	End Property
	Public Overridable ReadOnly Property TypeIcon As String
		Get
			' Folders get a fixed icon name; files read theirs from FileType.
			Return If(Me.IsFolder, "FOLDER.PNG", Me.FileType.Icon)
		End Get
	End Property
	Public Overridable ReadOnly Property TypeName As String
		Get
			Return Me.FileType?.Name
		End Get
	End Property
#End Region
	
#Region "Constructors"
	Protected Sub New()
		MyBase.New
	End Sub
#End Region
	
#Region "Properties Methods"
	''' <summary>
	''' Rejects blank names, trims the rest, and returns early when nothing changes. For files an
	''' extension is required: "site.css" resolves FileType for ".css", while "readme" throws.
	''' IsFolder must already be set when this runs.
	''' </summary>
	Public Overridable Sub SetName(ByVal name As String)
		If String.IsNullOrWhiteSpace(name) Then
			Throw New ArgumentNullException(NameOf(name))
		End If
		name = name.Trim
		' The comparison is case-sensitive, so renaming "a.css" to "A.CSS" still runs the
		' file-type lookup.
		If String.Equals(name, Me.Name) Then
			Return
		End If
		If Not Me.IsFolder Then
			Dim ext As String = IO.Path.GetExtension(name)
			If String.IsNullOrWhiteSpace(ext) Then
				Throw New ResourceException("Name '{0}' does not have an extension.", name)
			End If
			Me.FileType = FileType.LoadOrCreate(ext)
		End If
		Me.Name = name
	End Sub
#End Region
	
#Region "Content Methods"
	Public Overridable Function GetContent() As Byte()
		' Folders always give Nothing, and so does a file with no Blob yet.
		Return If(Me.IsFolder, Nothing, Me.Blob?.Content)
	End Function
	Public Overridable Sub SetContent(ByVal content As Byte())
		If (Me.IsFolder) Then
			Throw New ResourceException("Folders cannot have content.")
		End If
		If (content Is Nothing) Then
			If (Me.Blob IsNot Nothing) Then
				Me.Blob.Delete()
				Me.Blob = Nothing
			End If
			Return
		End If
		If (Me.Blob Is Nothing) Then
			Me.Blob = New Blob(content)
		Else
			Me.Blob.Content = content
			' The Blob reference stays the same, so the resource is marked changed explicitly.
			Me.SetChanged()
		End If
	End Sub
	
    Public Overridable Function GetStringContent() As String
        Dim content As Byte() = Me.GetContent()
		Return If(content Is Nothing, Nothing, TextEncoding.UTF8.GetString(content))
    End Function
	Public Overridable Sub SetStringContent(ByVal content As String)
        ' Whitespace-only text clears the content entirely instead of storing the whitespace.
        If String.IsNullOrWhiteSpace(content) Then
			Me.SetContent(Nothing)
		Else
			Me.SetContent(TextEncoding.UTF8.GetBytes(content))
        End If
    End Sub
#End Region
	
#Region "Instance Methods"
	Public Overridable Function GetPath(ByVal sep As String) As String
		Dim query As IQuery
		query = GetQuery("Resource.GetPath") _
			.SetGuid("id", Me.Id) _
			.SetString("sep", sep)
		Return query.Result(Of String)()
	End Function
	Public Overridable Function HasSubFolders() As Boolean
		Dim query As IQuery
		query = GetQuery("Resource.HasSubFolders") _
			.SetGuid("parent", Me.Id)
		Return query.Count() > 0
	End Function
	''' <summary>
	''' Only a folder can be an ancestor. The actual check is dst.IsDescendantOf(Me), so both
	''' directions rest on one query.
	''' </summary>
	Public Overridable Function IsAncestorOf(ByVal dst As Resource) As Boolean
		If dst Is Nothing Then
			Return False
		End If
		If Not Me.IsFolder Then
			Return (False)
		End If
		Return dst.IsDescendantOf(Me)
	End Function
	Public Overridable Function IsChildOf(ByVal dst As Resource) As Boolean
		' A root-level resource counts as a child only of Nothing.
		If (Me.Parent Is Nothing) Then
			Return (dst Is Nothing)
		End If
		' Parents are matched by Id, not by object reference.
		Return (dst IsNot Nothing) AndAlso (dst.Id = Me.Parent.Id)
	End Function
	Public Overridable Function IsDescendantOf(ByVal dst As Resource) As Boolean
		Dim query As IQuery
		query = GetQuery("Resource.IsDescendantOf") _
			.SetGuid("src", Me.Id) _
			.SetGuid("dst", dst.Id)
		' Any non-zero result means Me lies below dst.
		Return (query.Result(Of Integer)() <> 0)
	End Function
	''' <summary>
	''' Bypasses the entity's Content: an existing Blob row is overwritten by its Id, otherwise a
	''' new row is inserted and attached. SetChanged then marks the resource.
	''' </summary>
	Public Overridable Sub ReadFrom(ByVal src As Stream)
		If Me.IsFolder Then
			Throw New ResourceException("Folders cannot have content.")
		End If
		If (Me.Blob IsNot Nothing) Then
			Blob.Update(src, Me.Blob.Id)
		Else
			Me.Blob = Blob.Insert(src)
		End If
		Me.SetChanged()
	End Sub
	Public Overridable Sub WriteTo(ByVal dst As Stream)
		If Me.IsFolder Then
			Throw New ResourceException("Folders do not have content.")
		End If
		If (Me.Blob IsNot Nothing) Then
			' A file with no Blob leaves dst untouched.
			Blob.WriteTo(dst, Me.Blob.Id)
		End If
	End Sub
#End Region
	
#Region "Shared Methods"
    Public Shared Function CreateFile(ByVal parent As Resource, ByVal name As String, Optional ByVal desc As String = Nothing) As Resource
		If String.IsNullOrWhiteSpace(name) Then
			Throw New ArgumentNullException(NameOf(name))
		End If
        Dim resource As New Resource With {.Description = desc, .Parent = parent}
		resource.SetName(name)
		Return resource
    End Function
    Public Shared Function CreateFolder(ByVal parent As Resource, ByVal name As String) As Resource
		If String.IsNullOrWhiteSpace(name) Then
			Throw New ArgumentNullException(NameOf(name))
		End If
        ' IsFolder is set before SetName so the name needs no extension.
        Dim resource As New Resource With {.IsFolder = True, .Parent = parent}
		resource.SetName(name)
		Return resource
    End Function
	
	Public Shared Function GetChildIDs(ByVal parentID As Guid?) As IList(Of Guid)
		Dim query As IQuery = GetQuery("Resource.GetChildIDs")
		' Guid.Empty is treated like Nothing. Both query the root level by passing a null
		' parameter typed as Guid.
		If parentID.HasValue AndAlso parentID.Value <> Guid.Empty Then
			query.SetGuid("parent", parentID.Value)
		Else
			query.SetParameter("parent", Nothing, NHibernateUtil.Guid)
		End If
		Return query.List(Of Guid)()
	End Function
	Public Shared Function GetChildrenOf(ByVal parentID As Guid?) As IList(Of Resource)
		Dim query As IQuery = GetQuery("Resource.GetChildren")
		If parentID.HasValue AndAlso parentID.Value <> Guid.Empty Then
			query.SetGuid("parent", parentID.Value)
		Else
			query.SetParameter("parent", Nothing, NHibernateUtil.Guid)
		End If
		Return query.List(Of Resource)()
	End Function
	Public Shared Function GetFolders(ByVal parentID As Guid?) As IList(Of Resource)
		Dim query As IQuery = GetQuery("Resource.GetFolders")
		If parentID.HasValue AndAlso parentID.Value <> Guid.Empty Then
			query.SetGuid("parent", parentID.Value)
		Else
			query.SetParameter("parent", Nothing, NHibernateUtil.Guid)
		End If
		Return query.List(Of Resource)()
	End Function
	
	Public Shared Function GetResourceCount(ByVal resID As Guid?) As Integer
		Dim query As IQuery
		' A missing or empty ID switches to the query that counts all resources.
		If (Not resID.HasValue) OrElse (resID.Value = Guid.Empty) Then
			query = GetQuery("Resource.GetResourceCountAll")
		Else
			query = GetQuery("Resource.GetResourceCount") _
				.SetGuid("id", resID.Value)
		End If
		Return query.Result(Of Integer)()
	End Function
	Public Shared Function GetResourceIDs(ByVal resID As Guid) As IList(Of Guid)
		Dim query As IQuery = GetQuery("Resource.GetResourceIDs") _
			.SetGuid("id", resID)
		Return query.List(Of Guid)()
	End Function
	
	Public Shared Function IsTextExtension(ByVal ext As String) As Boolean
		Return Resource.TextExtensions.Contains(ext)
	End Function
	
	Public Shared Function LoadByName(ByVal parent As Resource, ByVal name As String) As Resource
		If String.IsNullOrWhiteSpace(name) Then
			Throw New ArgumentNullException(NameOf(name))
		End If
		name = name.Trim
		Dim query As IQuery = Sydatra.Data.Entities.PersistableBase(Of Resource, Guid).GetQuery("Resource.LoadByName")
		' A Nothing parent searches the root level, and the name is matched after trimming.
		If (parent IsNot Nothing) Then
			query.SetGuid("parent", parent.Id)
		Else
			query.SetParameter("parent", Nothing, NHibernateUtil.Guid)
		End If
		query.SetString("name", name)
		Return query.Result(Of Resource)()
	End Function
	Public Shared Function LoadByPath(ByVal path As String) As Resource
		Dim query = GetQuery("Resource.LoadByPath") _
			.SetString("path", path)
		' The path goes to the query as given, without the trimming LoadByName applies.
		Return query.Result(Of Resource)()
	End Function
#End Region
	
End Class
End Namespace
