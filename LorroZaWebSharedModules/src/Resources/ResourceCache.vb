' Serves files under the resources virtual root from a local disk cache backed by a resource file
' service. ResourceProvider claims app-relative paths under ~/resources and returns
' ResourceVirtualFile, whose Open builds a ResourceManagerRequest and asks ResourceManager for
' content. ResourceManager reads the disk copy kept by ResourceCache first unless the file is
' dynamic; otherwise it loads through the request from the service, stores static files on disk
' and removes any disk copy of dynamic ones. ResourcePath maps request paths onto the working
' directory and rejects disk paths that resolve outside the expected directory.
Imports Sydatra.Services

Namespace Resources

	Public NotInheritable Class ResourceCache

		Private Sub New()
		End Sub

		''' <summary>
		''' Opens the cached copy read-only with read sharing so several readers can hold it at
		''' once; returns Nothing when there is no file, which callers treat as a cache miss. The
		''' caller must close the stream.
		''' </summary>
		Public Shared Function GetFile(ByVal path As String) As System.IO.FileStream
			If path Is Nothing Then Throw New System.ArgumentException("path")

			Dim fileStream As System.IO.FileStream = Nothing
			Dim localPath As String = ResourcePath.ToDiskPath(path)

			If IO.File.Exists(localPath) Then
				fileStream = IO.File.Open(localPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
			End If

			Return fileStream
		End Function

		''' <summary>
		''' Removes the whole resources directory with everything below it; a missing directory is
		''' left alone.
		''' </summary>
		Public Shared Sub Invalidate()
			If System.IO.Directory.Exists(ResourcePath.ResourceDirectory) Then
				System.IO.Directory.Delete(ResourcePath.ResourceDirectory, True)
			End If
		End Sub

		''' <summary>
		''' Deletes one cached file or a whole cached folder. Because ToDiskPath returns a path
		''' already under RootPath unchanged, disk paths are accepted too, and a path equal to
		''' RootPath itself passes that check and is then refused by IsProhibited.
		''' </summary>
		Public Shared Sub Invalidate(ByVal path As String)
			If path Is Nothing Then Throw New System.ArgumentException("path")

			Dim localPath As String = ResourcePath.ToDiskPath(path)

			If ResourcePath.IsProhibited(localPath) Then Return

			If System.IO.File.Exists(localPath) Then
				System.IO.File.Delete(localPath)
			ElseIf System.IO.Directory.Exists(localPath) Then
				System.IO.Directory.Delete(localPath, True)
			End If
		End Sub

		''' <summary>
		''' Called with a disk path from GetFileFromResourceServer, which ToDiskPath accepts
		''' unchanged since it starts with RootPath. Any earlier file or folder at that path is
		''' removed and the parent folder created before the bytes are written.
		''' </summary>
		Public Shared Sub Cache(ByVal path As String, ByVal bytes() As Byte)
			If path Is Nothing Then Throw New System.ArgumentException("path")
			If bytes Is Nothing Then Throw New System.ArgumentException("bytes")

			Dim localPath As String = ResourcePath.ToDiskPath(path)

			Invalidate(localPath)

			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(localPath)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(localPath))
			End If

			IO.File.WriteAllBytes(localPath, bytes)
		End Sub

	End Class

	Public Class ResourceManagerResult
		Public Property Content() As IO.Stream
	End Class

	Public NotInheritable Class ResourceManager

		Private Sub New()
		End Sub

		''' <summary>
		''' Uses the cache unless the extension is a dynamic type and the service marks the file
		''' dynamic; for a dynamic type, evaluating IsDynamicFile already loads the file record from
		''' the service. Example: a.png is not a dynamic type, so its disk copy is used when
		''' present; a.css marked dynamic skips the cache and goes to the service.
		''' </summary>
		Public Shared Function GetFile(ByVal request As ResourceManagerRequest) As ResourceManagerResult
			Dim result As ResourceManagerResult = Nothing

			If Not request.IsDynamicFileType OrElse Not request.IsDynamicFile Then
				result = GetFileFromResourceCache(request)
			End If

			If result Is Nothing Then
				result = GetFileFromResourceServer(request)
			End If

			Return result
		End Function

		''' <summary>
		''' Byte-array form of the same lookup. A blank path gives Nothing; otherwise the content is
		''' copied out and its stream closed, which also releases the handle of a cached FileStream.
		''' </summary>
		Public Shared Function GetFile(ByVal path As String) As Byte()
			If String.IsNullOrWhiteSpace(path) Then Return Nothing

			Dim request As New ResourceManagerRequest(path)
			Dim memoryStream As New IO.MemoryStream
			Dim result As ResourceManagerResult = Nothing

			If Not request.IsDynamicFileType OrElse Not request.IsDynamicFile Then
				result = GetFileFromResourceCache(request)
			End If

			If result Is Nothing Then
				result = GetFileFromResourceServer(request)
			End If

			If result IsNot Nothing AndAlso result.Content IsNot Nothing Then
				result.Content.CopyTo(memoryStream)
				result.Content.Close()
			End If

			Return memoryStream.ToArray()
		End Function

		Private Shared Function GetFileFromResourceCache(ByVal request As ResourceManagerRequest) As ResourceManagerResult
			Dim fileStream As System.IO.FileStream = ResourceCache.GetFile(request.Path)
			Dim result As ResourceManagerResult = Nothing

			If fileStream IsNot Nothing Then
				result = New ResourceManagerResult With {.Content = fileStream}
			End If

			Return result
		End Function

		''' <summary>
		''' Each read of request.Content yields a new MemoryStream over the loaded bytes, so the
		''' copy written to disk and the stream returned do not share a read position. Static files
		''' are stored for later requests; dynamic files have any earlier disk copy removed.
		''' </summary>
		Private Shared Function GetFileFromResourceServer(ByVal request As ResourceManagerRequest) As ResourceManagerResult
			If Not request.IsDynamicFile AndAlso request.Content IsNot Nothing Then
				ResourceCache.Cache(ResourcePath.ToDiskPath(request.Path), request.Content.ToArray())
			End If

			If request.IsDynamicFile Then
				ResourceCache.Invalidate(request.Path)
			End If

			Return New ResourceManagerResult With {.Content = request.Content}
		End Function

	End Class

	''' <summary>
	''' Wraps one resource path: the dynamic-type flag comes from the extension alone at
	''' construction, while the file record and its bytes are fetched from the service on first use
	''' and kept for the life of this object.
	''' </summary>
	Public Class ResourceManagerRequest

		Private _isDynamicFileType As Boolean
		Private _file As Services.Resources.LoadFileDTO
		Private _path As String

		Public Property File() As Services.Resources.LoadFileDTO
			Get
				EnsureFile()
				Return _file
			End Get
			Private Set(ByVal value As Services.Resources.LoadFileDTO)
				_file = value
			End Set
		End Property

		Public Property Path() As String
			Get
				Return _path
			End Get
			Private Set(ByVal value As String)
				_path = value
			End Set
		End Property

		Public Property IsDynamicFileType() As Boolean
			Get
				Return _isDynamicFileType
			End Get
			Private Set(ByVal value As Boolean)
				_isDynamicFileType = value
			End Set
		End Property

		''' <summary>
		''' AndAlso skips the service call for extensions outside the dynamic set.
		''' </summary>
		Public ReadOnly Property IsDynamicFile() As Boolean
			Get
				Return Me.IsDynamicFileType AndAlso Me.File.IsDynamic
			End Get
		End Property

		''' <summary>
		''' Forces the bytes to be loaded, then returns a fresh stream on every read.
		''' </summary>
		Public ReadOnly Property Content() As IO.MemoryStream
			Get
				EnsureFile(True)
				Return New IO.MemoryStream(Me.File.Content)
			End Get
		End Property

		Sub New(ByVal path As String)
			Me.Path = path
			IsDynamicFileTypeCheck(path)
		End Sub

		Private Sub IsDynamicFileTypeCheck(ByVal path As String)
			Dim extension As String = Nothing

			If path IsNot Nothing Then
				extension = IO.Path.GetExtension(path)
			End If

			' GetExtension includes the leading dot, matching how the set's entries are written.
			Me.IsDynamicFileType = extension IsNot Nothing AndAlso _dynamicFileTypes.Contains(extension)
		End Sub

		''' <summary>
		''' Field initializers run before the constructor body, so this set is filled when the
		''' constructor calls IsDynamicFileTypeCheck; lookups ignore case, so .CSS matches .css.
		''' </summary>
		Private _dynamicFileTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
			".css",
			".htm",
			".html",
			".js",
			".json",
			".txt",
			".xml"
		}

		''' <summary>
		''' With ensureContent False, any loaded record suffices; with True, a record lacking bytes
		''' is fetched again. Example: IsDynamicFile loads the record, then Content returns early if
		''' its bytes came with it, or reloads otherwise.
		''' </summary>
		Private Sub EnsureFile(Optional ByVal ensureContent As Boolean = False)
			Dim hasFile As Boolean = _file IsNot Nothing
			Dim hasContent As Boolean = hasFile AndAlso _file.Content IsNot Nothing

			If (Not ensureContent AndAlso hasFile) OrElse (ensureContent AndAlso hasContent) Then Return

			Dim serviceResponse As ServiceResponse(Of Services.Resources.LoadFileDTO) =
				New Services.Resources.ResourceFileServiceClient().LoadFile(ResourcePath.ToHttpPath(Me.Path))

			If serviceResponse.HasError Then
				' A data access error is reported as a missing resource so
				' ResourceVirtualFile.Open can answer 404; any other error goes through
				' RuleViolationManager.
				If serviceResponse.Error.Code = RuleExceptionCode.DataAccessException Then
					Throw New Client.Shared.ResourceNotFoundException(ResourcePath.ToHttpPath(Me.Path))
				Else
					RuleViolationManager.Throw(serviceResponse.Error)
				End If
			Else
				_file = serviceResponse.Data
			End If
		End Sub

	End Class

	''' <summary>
	''' Sits in front of the previous virtual path provider: paths under the resources root are
	''' always reported as existing and served as ResourceVirtualFile, and every other path is
	''' passed to Previous.
	''' </summary>
	Public Class ResourceProvider
		Inherits System.Web.Hosting.VirtualPathProvider

		Public Shared ReadOnly Property VirtualRoot() As String
			Get
				Return "resources"
			End Get
		End Property

		Public Sub Start()
			' Registers an ignore route for every URL under the resources root so MVC routes do
			' not take those requests.
			System.Web.Mvc.RouteCollectionExtensions.IgnoreRoute(System.Web.Routing.RouteTable.Routes, ResourceProvider.VirtualRoot & "/{*pathInfo}")
		End Sub

		Public Overrides Function DirectoryExists(ByVal virtualDir As String) As Boolean
			If IsPathVirtual(virtualDir) Then
				Return True
			Else
				Return MyBase.Previous.DirectoryExists(virtualDir)
			End If
		End Function

		Public Overrides Function FileExists(ByVal virtualPath As String) As Boolean
			If IsPathVirtual(virtualPath) Then
				Return True
			Else
				Return MyBase.Previous.FileExists(virtualPath)
			End If
		End Function

		Public Overrides Function GetFile(ByVal virtualPath As String) As System.Web.Hosting.VirtualFile
			If IsPathVirtual(virtualPath) Then
				Return New ResourceVirtualFile(virtualPath)
			Else
				Return MyBase.Previous.GetFile(virtualPath)
			End If
		End Function

		''' <summary>
		''' Resource files report no cache dependency here and no hash below, so no file-change
		''' tracking is attached to them.
		''' </summary>
		Public Overrides Function GetCacheDependency(ByVal virtualPath As String, ByVal virtualPathDependencies As System.Collections.IEnumerable, ByVal utcStart As Date) As System.Web.Caching.CacheDependency
			If IsPathVirtual(virtualPath) Then
				Return Nothing
			Else
				Return MyBase.Previous.GetCacheDependency(virtualPath, virtualPathDependencies, utcStart)
			End If
		End Function

		Public Overrides Function GetFileHash(ByVal virtualPath As String, ByVal virtualPathDependencies As System.Collections.IEnumerable) As String
			If IsPathVirtual(virtualPath) Then
				Return Nothing
			Else
				Return MyBase.Previous.GetFileHash(virtualPath, virtualPathDependencies)
			End If
		End Function

		Public Function IsPathVirtual(ByVal path As String) As Boolean
			' Comparing the app-relative form lets both ~/resources/x and an absolute path such as
			' /app/resources/x in an app at /app match, ignoring case.
			Return System.Web.VirtualPathUtility.ToAppRelative(path).StartsWith("~/" & ResourceProvider.VirtualRoot, StringComparison.InvariantCultureIgnoreCase)
		End Function

	End Class

	Public NotInheritable Class ResourcePath

		Public Const ROOT_DIRECTORY As String = "/resources"

		''' <summary>
		''' Filled from the working directory on first use and then kept for the life of the
		''' process.
		''' </summary>
		Private Shared _rootPath As String
		Private Shared _resourceService As Services.Resources.IResourceService = New Services.Resources.ResourceServiceClient

		Private Sub New()
		End Sub

		Public Shared ReadOnly Property RootPath() As String
			Get
				EnsureRootPath()
				Return _rootPath
			End Get
		End Property

		Public Shared ReadOnly Property ResourceDirectory() As String
			Get
				Return String.Format("{0}{1}", RootPath, ROOT_DIRECTORY)
			End Get
		End Property

		Public Shared Function Exists(ByVal path As String) As Boolean
			If path Is Nothing Then Throw New System.ArgumentException("path")

			Return System.IO.File.Exists(ToDiskPath(path))
		End Function

		''' <summary>
		''' A path already under RootPath is only checked. Otherwise the app's virtual directory and
		''' then the /resources prefix are stripped, the rest is joined under ResourceDirectory and
		''' slashes become system separators. Example with RootPath C:\work and virtual directory
		''' /app on Windows: /app/resources/img/a.png becomes /img/a.png, then
		''' C:\work\resources\img\a.png.
		''' </summary>
		Public Shared Function ToDiskPath(ByVal path As String) As String
			Dim diskPath As String = path

			If path.StartsWith(RootPath) Then
				Return EnsureWithinDirectory(RootPath, diskPath)
			End If

			If diskPath.StartsWith(Sydatra.Client.Environment.ClientEnvironment.VirtualDirectory, StringComparison.InvariantCultureIgnoreCase) Then
				diskPath = diskPath.Substring(Sydatra.Client.Environment.ClientEnvironment.VirtualDirectory.Length)
			End If

			If diskPath.StartsWith(ROOT_DIRECTORY, StringComparison.InvariantCultureIgnoreCase) Then
				diskPath = diskPath.Substring(ROOT_DIRECTORY.Length)
			End If

			diskPath = RootPath & ROOT_DIRECTORY & diskPath
			diskPath = diskPath.Replace("/"c, IO.Path.DirectorySeparatorChar)

			Return EnsureWithinDirectory(ResourceDirectory, diskPath)
		End Function

		''' <summary>
		''' Resolves both paths, including any .. segments, and throws ArgumentException unless the
		''' result is the base itself or lies below it; adding the separator to the base keeps a
		''' sibling such as C:\work\resources2 from passing for C:\work\resources. The unresolved
		''' diskPath is returned.
		''' </summary>
		Private Shared Function EnsureWithinDirectory(ByVal baseDirectory As String, ByVal diskPath As String) As String
			Dim fullBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseDirectory), ".", baseDirectory)).TrimEnd("\"c, "/"c)
			Dim fullPath As String = IO.Path.GetFullPath(diskPath).TrimEnd("\"c, "/"c)

			If Not fullPath.Equals(fullBase, StringComparison.OrdinalIgnoreCase) AndAlso
			   Not fullPath.StartsWith(fullBase & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
				Throw New System.ArgumentException("path")
			End If

			Return diskPath
		End Function

		''' <summary>
		''' Produces the lowercase, forward-slash form passed to the file service, removing the
		''' working-directory prefix. Example with RootPath C:\work: C:\Work\resources\a.CSS gives
		''' /resources/a.css, while a request path such as /img/a.png is only lowercased.
		''' </summary>
		Public Shared Function ToHttpPath(ByVal path As String) As String
			Dim httpPath As String = path.ToLower
			Dim httpRoot As String = RootPath.ToLower.Replace("\", "/")

			httpPath = httpPath.Replace("\", "/")

			If httpPath.StartsWith(httpRoot, StringComparison.InvariantCultureIgnoreCase) Then
				httpPath = httpPath.Replace(httpRoot, String.Empty)
			End If

			If httpPath.StartsWith(httpRoot, StringComparison.InvariantCultureIgnoreCase) Then
				httpPath = httpPath.Replace(httpRoot, String.Empty)
			End If

			Return httpPath
		End Function

		''' <summary>
		''' Matches only the root itself, ignoring case and trailing slashes; nothing below the root
		''' counts as prohibited.
		''' </summary>
		Public Shared Function IsProhibited(ByVal path As String) As Boolean
			Return (RootPath.ToLower.TrimEnd(Char.Parse("/")) = path.ToLower.TrimEnd(Char.Parse("/")))
		End Function

		''' <summary>
		''' While the working directory is not ready this throws and stores nothing, so a later call
		''' tries again.
		''' </summary>
		Private Shared Sub EnsureRootPath()
			If _rootPath Is Nothing Then
				If Sydatra.Client.Environment.ClientEnvironment.IsWorkingDirectoryReady Then
					_rootPath = Sydatra.Client.Environment.ClientEnvironment.WorkingDirectory
				Else
					RuleViolationManager.Throw("Working Directory must be set in order to perform resource operations.")
				End If
			End If
		End Sub

	End Class

	''' <summary>
	''' Virtual file for a path under the resources root; Open maps it to a resource path and
	''' returns the content stream that ASP.NET serves.
	''' </summary>
	Public Class ResourceVirtualFile
		Inherits System.Web.Hosting.VirtualFile

		Sub New(ByVal virtualPath As String)
			MyBase.New(virtualPath)
		End Sub

		Public Overrides Function Open() As IO.Stream
			Dim request As New ResourceManagerRequest(ConvertToResourcesPath(MyBase.VirtualPath))
			Dim stream As IO.Stream = Nothing

			Try
				If request.IsDynamicFile Then
					stream = GetDynamicFileType(request)
				Else
					stream = GetStaticFileType(request)
				End If
			Catch ex As Client.Shared.ResourceNotFoundException
				' A path that holds no file answers 404 with an empty body.
				SetHttpStatusCode404()
				stream = New IO.MemoryStream
			End Try

			Return stream
		End Function

		Private Sub SetHttpStatusCode404()
			System.Web.HttpContext.Current.Response.StatusCode = System.Net.HttpStatusCode.NotFound
		End Sub

		Private Sub SetHttpExpirationHeaders()
			' Static files may be cached by clients for four hours, but expire at once while
			' maintenance mode is on.
			If Client.Shared.MaintenanceSettings.Current.IsOn Then
				System.Web.HttpContext.Current.Response.Cache.SetExpires(Now)
			Else
				System.Web.HttpContext.Current.Response.Cache.SetExpires(Now.AddHours(4))
			End If
		End Sub

		Private Function ConvertToResourcesPath(ByVal virtualPath As String) As String
			Dim pathValue As String = virtualPath.ToLower
			' Example for an app whose ~/resources resolves to /app/resources:
			' /app/resources/img/a.png becomes /img/a.png, lowercased, which is the form
			' ResourceManagerRequest and ResourcePath expect.
			Dim rootValue As String = Sydatra.Client.Environment.ClientEnvironment.ResolveUrl("~/" & ResourceProvider.VirtualRoot).ToLower

			If pathValue.StartsWith(rootValue) Then
				pathValue = pathValue.Replace(rootValue, String.Empty)
			End If

			Return pathValue
		End Function

		''' <summary>
		''' Dynamic files are returned without the expiration headers that static files get.
		''' </summary>
		Private Function GetDynamicFileType(ByVal request As ResourceManagerRequest) As IO.Stream
			Dim stream As IO.Stream = Nothing
			Dim result As ResourceManagerResult = ResourceManager.GetFile(request)

			If result Is Nothing Then
				SetHttpStatusCode404()
				stream = New IO.MemoryStream
			Else
				stream = result.Content
			End If

			Return stream
		End Function

		Private Function GetStaticFileType(ByVal request As ResourceManagerRequest) As IO.Stream
			Dim stream As IO.Stream = Nothing
			Dim result As ResourceManagerResult = ResourceManager.GetFile(request)

			If result Is Nothing Then
				SetHttpStatusCode404()
				stream = New IO.MemoryStream
			Else
				SetHttpExpirationHeaders()
				stream = result.Content
			End If

			Return stream
		End Function

	End Class

End Namespace
