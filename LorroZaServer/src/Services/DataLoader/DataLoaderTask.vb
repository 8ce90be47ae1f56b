' Runs one data-load job from an uploaded spreadsheet. It persists a job record, opens the
' workbook and loads the optional variables sheet, then lets DataLoaderTabs register one loader
' per configured tab. Every loader is validated in registration order, and imports run only when
' the request is not validate-only and no errors were counted. Loaders share the task's Cache,
' Workbook and error style. After the task ends, OnTaskComplete saves the marked-up workbook to
' the job and sets its status from the exception and error count.
Imports System.IO
Imports System.Threading
Imports Aspose
Imports Aspose.Cells
Imports LorroZa.Core
Imports LorroZa.Services.DataLoader
Imports Sydatra.Core
Imports Sydatra.Core.Security
Imports Sydatra.Core.Internals
Imports System.Drawing

Namespace Services.DataLoader

    Public NotInheritable Class DataLoaderTask
        Inherits Sydatra.Server.Services.Tasks.ServiceTask

        ''' <summary>
        ''' Sets the Aspose.Cells license once, when the type is first used, before any workbook is
        ''' opened.
        ''' </summary>
        Shared Sub New()
            Dim lic As Cells.License = New Cells.License
            lic.SetLicense("Aspose.Cells.lic")
        End Sub

        Private Sub New(consoleMode As Boolean)
            Me.IsConsole = consoleMode
        End Sub

        ''' <summary>
        ''' Returns the task id at once, so callers can follow the job by id.
        ''' </summary>
        Public Shared Function StartJob(req As DataLoaderRequest, Optional isConsole As Boolean = False) As Guid
            Dim inst As New DataLoaderTask(isConsole)
            inst.RunTask(AddressOf inst.LoaderTask, req)
            Return inst.Id
        End Function

        Private Sub LoaderTask(state As Object)
            Dim req As DataLoaderRequest = CType(state, DataLoaderRequest)
            Me.Init(req)
            Me.Validate()
            ' Import is skipped after any validation error, including errors raised during Init.
            If Not req.ValidateOnly AndAlso Me.NumErrors = 0 Then
                Me.Import()
            End If
        End Sub

        Private Sub Init(req As DataLoaderRequest)
            Me.InitJob(req)
            Me.InitWorkbook(req)
            ' Variables are loaded into the shared cache before the tab loaders are created, so
            ' they are in place before those loaders validate.
            Me.NumErrors += VariableLoader.Init(Me)
            If Me.IsConsole AndAlso Me.NumErrors > 0 Then
                Console.WriteLine()
            End If
            Me.NumErrors += DataLoaderTabs.Init(Me)
            ' Progress steps are one for Init plus one per loader for validation, and one more per
            ' loader when importing. For example, 3 loaders give 4 steps for validate-only and 7
            ' for a full load. NextStep(1) then marks Init as done.
            If req.ValidateOnly Then
                Me.AddSteps(Me.Loaders.Count + 1)
            Else
                Me.AddSteps(Me.Loaders.Count * 2 + 1)
            End If
            Me.NextStep(1)
        End Sub

        ''' <summary>
        ''' Persists the job with its source bytes in its own session and transaction, so
        ''' OnTaskComplete can load it by Id later.
        ''' </summary>
        Private Sub InitJob(req As DataLoaderRequest)
            Using New Sydatra.Core.CoreSession()
                Using New Sydatra.Core.CoreTransaction()
                    Dim job As New Jobs.DataLoaderJob(Me.Id, req.Name, req.ValidateOnly)
                    job.SetSource(req.Content)
                    job.Persist()
                End Using
            End Using
        End Sub

        Private Sub InitWorkbook(req As DataLoaderRequest)
            Try
                Using mstream As New MemoryStream(req.Content)
                    Me.Workbook = New Workbook(mstream)
                End Using

            Catch ex As Exception
                Log.Warn("Failed to load workbook.", ex)
                Throw New Exception(My.Resources.DATA_LOADER_INVALID_SOURCE)
            End Try
            ' we're done with the source, null it out
            req.Content = Nothing
            ' Moves the selection back to the first sheet and cell A1, so the returned workbook
            ' opens at the top.
            Me.Workbook.Worksheets.ActiveSheetIndex = 0
            For Each ws In Me.Workbook.Worksheets
                ws.ActiveCell = "A1"
            Next
            ' Loaders apply this style to cells with errors: a solid red fill with white text.
            ' StyleFlag limits what is applied to shading and font colour.
            Me.ErrorStyle = Me.Workbook.CreateStyle()
            Me.ErrorStyle.ForegroundColor = Color.Red
            Me.ErrorStyle.Font.Color = Color.White
            Me.ErrorStyle.Pattern = BackgroundType.Solid
            Me.StyleFlag = New StyleFlag
            Me.StyleFlag.CellShading = True
            Me.StyleFlag.FontColor = True
        End Sub

        ''' <summary>
        ''' Loaders import as "SYSTEM", and the Finally block restores the caller's user name even
        ''' if a loader throws.
        ''' </summary>
        Private Sub Import()
            Dim cur_user_name As String = UserInfo.GetCurrentUserName
            UserInfo.SetCurrentUserName("SYSTEM")
            Try
                For Each loader In Me.Loaders
                    If Me.IsConsole Then
                        Console.WriteLine()
                    End If
                    loader.Import()
                    Me.NextStep(1)
                Next
                ' The database views are rebuilt once, after all loaders have run, only when a
                ' model tab was registered.
                If Me.UpdateModel Then
                    Using New Sydatra.Core.CoreSession
                        Using New Sydatra.Core.CoreTransaction
                            LorroZa.Core.Extensions.ExtensionSQL.UpdateViews()
                        End Using
                    End Using
                End If
            Finally
                UserInfo.SetCurrentUserName(cur_user_name)
            End Try
        End Sub

        Private Sub Validate()
            If Me.IsConsole Then
                Console.WriteLine()
            End If
            For Each loader In Me.Loaders
                Me.NumErrors += loader.Validate()
                Me.NextStep(1)
            Next
            If Me.NumErrors > 0 Then
                If Me.IsConsole Then
                    Console.WriteLine()
                End If
                ' Adds the plural "s" only for counts above one, for example "Found 1 validation
                ' error" and "Found 2 validation errors".
                Me.LogWarn("Found {0} validation error{1}; see output file.", Me.NumErrors, If(Me.NumErrors > 1, "s", String.Empty))
            End If
        End Sub

        ''' <summary>
        ''' Workbook is Nothing when loading failed, so no output is saved in that case. A failed
        ''' save is recorded in Exception, which gives the job the Error status.
        ''' </summary>
        Protected Overrides Sub OnTaskComplete()
            Using New CoreSession()
                Using New CoreTransaction()
                    Dim job As Jobs.DataLoaderJob = Jobs.DataLoaderJob.Load(Me.Id)
                    If Me.Workbook IsNot Nothing Then
                        Dim outFormat As Cells.SaveFormat = SaveFormat.Xlsx
                        ' Macro-enabled input is saved back as xlsm. Every other format is written
                        ' as xlsx.
                        If Me.Workbook.FileFormat = FileFormatType.Xlsm Then
                            outFormat = SaveFormat.Xlsm
                        End If
                        Try
                            Using mstream As New System.IO.MemoryStream
                                Me.Workbook.Save(mstream, outFormat)
                                job.SetOutput(mstream.ToArray)
                            End Using
                        Catch ex As Exception
                            Log.Error("Failed to save workbook.", ex)
                            Me.Exception = ex
                        End Try
                    End If
                    job.DateCompleted = System.DateTime.Now
                    ' An exception outranks validation errors, so the status is Error, then
                    ' Invalid, then Complete.
                    If Me.Exception IsNot Nothing Then
                        job.JobStatus = Jobs.JobStatus.Error
                    ElseIf Me.NumErrors > 0 Then
                        job.JobStatus = Jobs.JobStatus.Invalid
                    Else
                        job.JobStatus = Jobs.JobStatus.Complete
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Messages go through String.Format, so literal braces in fmt must be doubled. Only info
        ''' messages also update the task's current action.
        ''' </summary>
        Friend Sub LogInfo(fmt As String, ParamArray args As Object())
            Dim msg As String = String.Format(fmt, args)
            Log.Info(msg)
            Me.AddInfo(msg)
            Me.SetAction(msg)
        End Sub

        Friend Sub LogWarn(fmt As String, ParamArray args As Object())
            Dim msg As String = String.Format(fmt, args)
            Log.Warn(msg)
            Me.AddWarn(msg)
        End Sub

        Friend Sub LogError(fmt As String, ParamArray args As Object())
            Dim msg As String = String.Format(fmt, args)
            Log.Error(msg)
            Me.AddError(msg)
        End Sub

        ''' <summary>
        ''' Loaders are kept once per tab name, compared case-insensitively, and in call order. A
        ''' second loader for the same tab is dropped without notice.
        ''' </summary>
        Friend Sub RegisterLoader(loader As DataLoaderBase)
            If Not Me.tabNames.Contains(loader.TabName) Then
                Me.tabNames.Add(loader.TabName)
                Me.Loaders.Add(loader)
            End If
        End Sub

        ''' <summary>
        ''' Valid only after InitWorkbook has created ErrorStyle.
        ''' </summary>
        Friend ReadOnly Property ErrorColor As Color
            Get
                Return Me.ErrorStyle.ForegroundColor
            End Get
        End Property

        ''' <summary>
        ''' Shared by all loaders of this task. VariableLoader stores the "(vars)" values here.
        ''' </summary>
        Friend ReadOnly Cache As New DataCache
        Friend ReadOnly IsConsole As Boolean
        ''' <summary>
        ''' Set by DataLoaderTabs when a model tab is registered. It triggers the view update after
        ''' import and blocks data tabs.
        ''' </summary>
        Friend UpdateModel As Boolean
        Friend Workbook As Workbook
        Friend ErrorStyle As Style
        Friend StyleFlag As StyleFlag

        Private NumErrors As Integer
        Private ReadOnly Loaders As New List(Of DataLoaderBase)
        Private ReadOnly tabNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    End Class

End Namespace
