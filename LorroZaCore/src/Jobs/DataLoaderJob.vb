' Persists one data-load run: who started it, when, whether it only validates, its status, and its
' source and output contents held as blobs. The public constructor starts a job as Running,
' stamped with the current user and local time. The Get and Set methods wrap the protected blob
' properties, where a Nothing content deletes the blob. Deletion is refused while a job is
' Running, and both bulk helpers go through that same rule.
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports NHibernate
Imports NHibernate.Criterion

Namespace Jobs

  ''' <summary>
  ''' Represents a Data Loader job.
  ''' </summary>
  Public Class DataLoaderJob
    Inherits PersistableBase(Of DataLoaderJob, Guid)

    ''' <summary>
    ''' NHibernate needs a parameterless constructor, and its proxies rely on the Overridable
    ''' members.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Sub New(id As Guid, srcName As String, validateOnly As Boolean)
      Me.Id = id
      Me.CreatedBy = CurrentUser.GetName()
      ' This is local time from Date.Now, not UTC.
      Me.DateCreated = Date.Now
      Me.IsValidateOnly = validateOnly
      Me.JobStatus = JobStatus.Running
      Me.SourceName = srcName
    End Sub

    Public Overridable Property CreatedBy As String

    Public Overridable Property DateCreated As DateTime

    Public Overridable Property DateCompleted As DateTime?

    Public Overridable Property IsValidateOnly As Boolean

    Public Overridable Property JobStatus As JobStatus

    Protected Overridable Property Output As Resources.Blob

    Protected Overridable Property Source As Resources.Blob

    Public Overridable Property SourceName As String

    Public Overridable Function HasOutput() As Boolean
      Return (Me.Output IsNot Nothing)
    End Function

    Public Overridable Function GetOutput() As Byte()

      If (Me.Output Is Nothing) Then Return Nothing
      Return Me.Output.Content

    End Function

    ''' <summary>
    ''' Nothing deletes and clears any existing output blob. Otherwise an existing blob is reused
    ''' and only its content is replaced.
    ''' </summary>
    Public Overridable Sub SetOutput(content As Byte())

      If (content Is Nothing) Then
        If (Me.Output IsNot Nothing) Then
          Me.Output.Delete()
          Me.Output = Nothing
        End If
      Else
        If (Me.Output Is Nothing) Then
          Me.Output = New Resources.Blob(content)
        Else
          Me.Output.Content = content
        End If
      End If

    End Sub

    Public Overridable Function GetSource() As Byte()

      If (Me.Source Is Nothing) Then Return Nothing
      Return Me.Source.Content

    End Function

    ''' <summary>
    ''' Follows the same rules as SetOutput, applied to the source blob.
    ''' </summary>
    Public Overridable Sub SetSource(content As Byte())

      If (content Is Nothing) Then
        If (Me.Source IsNot Nothing) Then
          Me.Source.Delete()
          Me.Source = Nothing
        End If
      Else
        If (Me.Source Is Nothing) Then
          Me.Source = New Resources.Blob(content)
        Else
          Me.Source.Content = content
        End If
      End If

    End Sub

    Public Overrides Sub Delete()
      ' Running jobs are skipped silently, with no exception and no indication to the caller.
      If (Me.JobStatus <> Jobs.JobStatus.Running) Then MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Loads every job through the named query. Running ones survive because they pass through
    ''' Delete.
    ''' </summary>
    Public Shared Sub DeleteAll()
      For Each item As DataLoaderJob In List()
        item.Delete()
      Next
    End Sub

    Private Shared Function List() As IList(Of DataLoaderJob)

      Dim q As IQuery = CurrentSession.GetQuery("DataLoaderJob.List")
      Return q.List(Of DataLoaderJob)()

    End Function

    Public Shared Sub DeleteJobs(ByVal jobIds As IEnumerable(Of Guid))

      For Each jobId As Guid In jobIds
        ' Ids for which Load yields Nothing are skipped, and Running jobs are left in place by
        ' Delete.
        Dim item As DataLoaderJob = DataLoaderJob.Load(jobId)
        If (item IsNot Nothing) Then item.Delete()
      Next

    End Sub

  End Class

End Namespace
