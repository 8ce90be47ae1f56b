' Runs one data-loader job over an uploaded workbook. It records the job, parses the workbook and
' lets the variable and tab configuration register per-sheet loaders. It then validates every
' loader and imports them, unless only validation was asked for or errors were found. Errors are
' marked in the workbook itself, and on completion the marked workbook is saved as the job's
' output together with a status. NumErrors collects counts from every stage and decides both
' whether import runs and which status the job gets.
Imports System.IO
Imports System.Drawing
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Security
Imports Aspose.Cells
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.DataLoader
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports LorroZa.Server.DataLoader.Loaders
Imports LorroZa.Services
Imports LorroZa.Services.DataLoader
Imports LorroZa.Services.Security

Public NotInheritable Class DataLoaderTask
    Inherits ServiceTask

    ''' <summary>
    ''' Applies the Aspose.Cells license file once, on first use of this type, before it opens any
    ''' workbook.
    ''' </summary>
    Shared Sub New()
        Dim license = New License()
        license.SetLicense("Aspose.Cells.lic")
    End Sub

#Region " Task Start "
    Private Sub New(isConsole As Boolean)

        Me.IsConsole = isConsole
        IsUnlimited = MaxUserValidator.HasUnlimitedUsers(UserLicenseType.Dynamic)
    End Sub

    Public Shared Function Run(req As DataLoaderRequest, Optional isConsole As Boolean = False) As TaskDTO

        Dim worker = New DataLoaderTask(isConsole)
        ' The returned TaskDTO carries the same Id that InitJob uses as the key of the job record.
        worker.RunTask(AddressOf worker.LoaderTask, req)
        Return New TaskDTO(worker.Id)
    End Function

    Private Sub LoaderTask(state As Object)
        Dim request = DirectCast(state, DataLoaderRequest)
        Me.Init(request)
        Me.Validate()

        ' Import runs only when init and validation together found zero errors, so one bad row
        ' anywhere blocks the whole import.
        If request.ValidateOnly = False AndAlso NumErrors = 0 Then
            Me.Import()
        End If
    End Sub

#End Region

#Region " Init "
    Private Sub Init(req As DataLoaderRequest)
        Me.InitJob(req)
        Me.InitWorkbook(req)

        ' Init errors are counted before validation, so they also block import.
        NumErrors += VariableLoader.Init(Me)

        If IsConsole AndAlso NumErrors > 0 Then
            Console.WriteLine()
        End If

        NumErrors += DataLoaderTabs.Init(Me)

        ' Allows one step for init, one per loader for validation and, when importing, one more
        ' per loader. For example, 3 loaders give 4 steps when validating only and 7 otherwise.
        ' The NextStep(1) call below uses up the init step.
        If req.ValidateOnly Then
            Me.AddSteps(Loaders.Count + 1)
        Else
            Me.AddSteps(Loaders.Count * 2 + 1)
        End If

        Me.NextStep(1)
    End Sub

    ''' <summary>
    ''' Persists the job and its source bytes under this task's Id before parsing, so OnTaskComplete
    ''' can load the job even when the workbook fails to load.
    ''' </summary>
    Private Sub InitJob(req As DataLoaderRequest)
        Using New DataSession

            Dim job As New DataLoaderJob(Me.Id, req.Name, req.ValidateOnly)
            job.SetSource(req.Content)
            job.Persist()

        End Using
    End Sub

    Private Sub InitWorkbook(req As DataLoaderRequest)

        Try
            Using stream = New MemoryStream(req.Content)
                Me.Workbook = New Workbook(stream)
            End Using

        Catch ex As Exception
            ' The detailed exception goes only to the log; the caller sees a generic message.
            Log.Warn("Failed to load workbook.", ex)

            Throw New Exception("Failed to load input file.")
        End Try

        ' Clears the request's reference to the uploaded bytes once the workbook holds them.
        req.Content = Nothing

        ' Resets the selection so the returned file opens on the first sheet at A1.
        Me.Workbook.Worksheets.ActiveSheetIndex = 0
        For Each ws In Me.Workbook.Worksheets
            ws.ActiveCell = "A1"
        Next

        ' Red fill with white text marks cells that fail validation. StyleFlag limits applying
        ' this style to shading and font color, so the cell's other formatting stays.
        Me.ErrorStyle = Me.Workbook.CreateStyle()
        Me.ErrorStyle.ForegroundColor = Color.Red
        Me.ErrorStyle.Font.Color = Color.White
        Me.ErrorStyle.Pattern = BackgroundType.Solid

        Me.StyleFlag = New StyleFlag()
        Me.StyleFlag.CellShading = True
        Me.StyleFlag.FontColor = True
    End Sub

#End Region

#Region " Import "
    Private Sub Import()

        ' Loaders import as the system user, in registration order, and each one advances one
        ' step.
        Using CurrentUser.AsSystem()
            For Each loader In Loaders
                If IsConsole Then
                    Console.WriteLine()
                End If

                loader.Import()
                NextStep(1)
            Next

            ' Views are rebuilt once, after all loaders have run, when any model tab was
            ' registered.
            If UpdateModel Then
                Using New DataSession()
                    ExtensionSQL.UpdateViews()
                End Using
            End If
        End Using
    End Sub
#End Region

#Region " Validate "
    Private Sub Validate()

        If IsConsole Then
            Console.WriteLine()
        End If

        For Each loader In Loaders
            NumErrors += loader.Validate()
            NextStep(1)
        Next

        If NumErrors > 0 Then
            If IsConsole Then
                Console.WriteLine()
            End If

            ' For example, 1 error gives "1 validation error" and 2 errors give "2 validation
            ' errors".
            LogWarn("Found {0} validation error{1}; see output file.", NumErrors, If(NumErrors > 1, "s", String.Empty))
        End If
    End Sub

#End Region

#Region " Task Complete "
    ''' <summary>
    ''' Saves the marked workbook as the job output and sets the status. Exception takes precedence
    ''' over Warnings, which takes precedence over Success.
    ''' </summary>
    Protected Overrides Sub OnTaskComplete()

        Using New DataSession

            Dim job = PersistableBase(Of DataLoaderJob, Guid).Load(Id)

            If Workbook IsNot Nothing Then

                Dim formatType = SaveFormat.Xlsx
                ' Macro-enabled input is saved as xlsm so its macros survive; any other format
                ' comes back as xlsx.
                If Workbook.FileFormat = FileFormatType.Xlsm Then
                    formatType = SaveFormat.Xlsm
                End If

                Try
                    Using stream As New MemoryStream()
                        Workbook.Save(stream, formatType)
                        job.SetOutput(stream.ToArray())
                    End Using

                Catch ex As Exception
                    Log.Error("Failed to save workbook.", ex)
                    ' A failed save marks the job with the Exception status.
                    Me.Exception = ex
                End Try
            End If

            job.DateCompleted = DateTime.Now

            If Exception IsNot Nothing Then
                job.JobStatus = DataLoaderStatus.Exception

            ElseIf NumErrors > 0 Then
                job.JobStatus = DataLoaderStatus.Warnings
            Else
                job.JobStatus = DataLoaderStatus.Success
            End If
        End Using
    End Sub
#End Region

#Region " Logging "
    ''' <summary>
    ''' Besides logging, LogInfo makes the message the task's current action; LogWarn and LogError
    ''' do not.
    ''' </summary>
    Friend Sub LogInfo(fmt As String, ParamArray args() As Object)
        Dim msg = String.Format(fmt, args)
        Log.Info(msg)
        Me.AddInfo(msg)
        Me.SetAction(msg)
    End Sub

    Friend Sub LogWarn(fmt As String, ParamArray args() As Object)
        Dim msg = String.Format(fmt, args)
        Log.Warn(msg)
        Me.AddWarn(msg)
    End Sub

    Friend Sub LogError(fmt As String, ParamArray args() As Object)
        Dim msg = String.Format(fmt, args)
        Log.Error(msg)
        Me.AddError(msg)
    End Sub
#End Region

    ''' <summary>
    ''' Can be read only after InitWorkbook has created ErrorStyle.
    ''' </summary>
    Friend ReadOnly Property ErrorColor As Color
        Get
            Return ErrorStyle.ForegroundColor
        End Get
    End Property

    Friend Workbook As Workbook

    Friend ErrorStyle As Style

    Friend StyleFlag As StyleFlag

    Friend ReadOnly IsConsole As Boolean

    Friend ReadOnly IsUnlimited As Boolean

    Friend ReadOnly Cache As New DataCache()

    Friend UpdateModel As Boolean

    ''' <summary>
    ''' Totals the errors from init and validation; this count gates import and sets the final
    ''' status.
    ''' </summary>
    Private NumErrors As Integer

    ''' <summary>
    ''' Keeps loaders in registration order, which is the order for both validation and import.
    ''' </summary>
    Private ReadOnly Loaders As New List(Of DataLoader)()

    Private ReadOnly TabNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Only the first loader for a given TabName is kept, and later ones with the same name in any
    ''' case are ignored. Registration order therefore decides which loader wins.
    ''' </summary>
    Friend Sub RegisterLoader(loader As DataLoader)

        If TabNames.Contains(loader.TabName) = False Then

            Me.TabNames.Add(loader.TabName)
            Me.Loaders.Add(loader)
        End If
    End Sub

    Private Sub References()
        Dim response = New ServiceResponse
    End Sub

End Class
