' Persists one data loader run keyed by a Guid, recording who started it, when, whether it only
' validates, its status and the source name. The uploaded source and the produced output are each
' kept in a Blob, read and written as byte arrays through the Get and Set methods or streamed to a
' file by blob Id. The shared batch methods find jobs through a named query or by Id and remove
' each one through Delete.
Imports Sydatra.Core.Security
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Resources
Imports LorroZa.Services.DataLoader

Namespace DataLoader
''' <summary>
''' Represents a completed Data Loader Job.
''' </summary>
Public Class DataLoaderJob : Inherits PersistableBase(Of DataLoaderJob, Guid)

    Private _CreatedBy As String
    Private _DateCreated As Date
    Private _DateCompleted As DateTime?
    Private _IsValidateOnly As Boolean
    Private _JobStatus As DataLoaderStatus
    Private _Output, _Source As Blob
    Private _SourceName As String

    Public Overridable Property CreatedBy As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property

    Public Overridable Property DateCreated As Date
        Get
            Return _DateCreated
        End Get
        Set(value As Date)
            _DateCreated = value
        End Set
    End Property

    Public Overridable Property DateCompleted As Date?
        Get
            Return _DateCompleted
        End Get
        Set(value As Date?)
            _DateCompleted = value
        End Set
    End Property

    Public Overridable Property IsValidateOnly As Boolean
        Get
            Return _IsValidateOnly
        End Get
        Set(value As Boolean)
            _IsValidateOnly = value
        End Set
    End Property

    Public Overridable Property JobStatus As DataLoaderStatus
        Get
            Return _JobStatus
        End Get
        Set(value As DataLoaderStatus)
            _JobStatus = value
        End Set
    End Property

    Protected Overridable Property Output As Blob
        Get
            Return _Output
        End Get
        Set(value As Blob)
            _Output = value
        End Set
    End Property

    Protected Overridable Property Source As Blob
        Get
            Return _Source
        End Get
        Set(value As Blob)
            _Source = value
        End Set
    End Property

    Public Overridable Property SourceName As String
        Get
            Return _SourceName
        End Get
        Set(value As String)
            _SourceName = value
        End Set
    End Property


    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Stamps the job with the current user's name and the local time from DateTime.Now and starts
    ''' it as Running. DateCompleted stays Nothing, and no Source or Output blob exists until
    ''' SetSource or SetOutput is called.
    ''' </summary>
    Public Sub New(id As Guid, srcName As String, validateOnly As Boolean)
        Me.Id = id
        Me.CreatedBy = CurrentUser.GetName
        Me.DateCreated = DateTime.Now()
        Me.IsValidateOnly = validateOnly
        Me.JobStatus = DataLoaderStatus.Running
        Me.SourceName = srcName
    End Sub


#Region "   Data   "

#Region "   Delete   "

    ''' <inheritdoc/>
    Public Overrides Sub Delete()
        ' Comparing an enum to Nothing tests for its zero value, so a job whose JobStatus holds
        ' that value skips the base delete entirely.
        If Me.JobStatus = Nothing Then Return
        MyBase.Delete()
    End Sub

#End Region

#Region "   Output   "

    Public Overridable Function HasOutput() As Boolean
        Return (Me.Output IsNot Nothing)
    End Function

    Public Overridable Function GetOutput() As Byte()
        Return If((Me.Output Is Nothing), Nothing, Me.Output.Content)
    End Function

    ''' <summary>
    ''' Nothing deletes the existing blob and clears the reference. Otherwise the first call creates
    ''' a Blob, and later calls overwrite the Content of that same Blob object in place.
    ''' </summary>
    Public Overridable Sub SetOutput(content As Byte())

        If content Is Nothing Then

            If Me.Output IsNot Nothing Then
                Me.Output.Delete()
                Me.Output = Nothing
            End If

        Else

            If Me.Output Is Nothing Then
                Me.Output = New Blob(content)
            Else
                Me.Output.Content = content
            End If

        End If

    End Sub

#End Region

#Region "   Source   "

    Public Overridable Function GetSource() As Byte()
        Return If((Me.Source Is Nothing), Nothing, Me.Source.Content)
    End Function

    ''' <summary>
    ''' Follows the same create, overwrite or delete pattern as SetOutput, applied to the Source
    ''' blob.
    ''' </summary>
    Public Overridable Sub SetSource(content As Byte())

        If content Is Nothing Then

            If Me.Source IsNot Nothing Then
                Me.Source.Delete()
                Me.Source = Nothing
            End If

        Else

            If Me.Source Is Nothing Then
                Me.Source = New Blob(content)
            Else
                Me.Source.Content = content
            End If

        End If

    End Sub

    ''' <summary>
    ''' Output must already be set, which HasOutput checks. File.Create overwrites any existing
    ''' file, and Blob.WriteTo streams the stored content by blob Id instead of going through
    ''' GetOutput.
    ''' </summary>
    Public Overridable Sub WriteOutputTo(filePath As String)
        Using fs As IO.FileStream = IO.File.Create(filePath)
            Blob.WriteTo(fs, Me.Output.Id)
        End Using
    End Sub

    Public Overridable Sub WriteSourceTo(filePath As String)
        Using fs As IO.FileStream = IO.File.Create(filePath)
            Blob.WriteTo(fs, Me.Source.Id)
        End Using
    End Sub

#End Region

#Region "   Batch   "

    Public Shared Sub DeleteAll()
        ' Each listed job goes through the instance Delete, so jobs whose status is the zero value
        ' remain.
        For Each job As DataLoaderJob In List()
            job.Delete()
        Next
    End Sub

    Private Shared Function [List]() As IList(Of DataLoaderJob)
        Return GetQuery("DataLoaderJob.List").List(Of DataLoaderJob)()
    End Function

    Public Shared Sub DeleteJobs(jobIds As IEnumerable(Of Guid))
        For Each jobId As Guid In jobIds
            ' Ids that load no job are skipped.
            Dim j As DataLoaderJob = Load(jobId)
            If j IsNot Nothing Then j.Delete()
        Next
    End Sub

#End Region

#End Region

End Class
End Namespace
