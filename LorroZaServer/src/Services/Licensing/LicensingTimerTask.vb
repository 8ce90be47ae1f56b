Imports System.Threading
Imports Sydatra.Core.Licensing
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Logging
Imports Sydatra.Server
Imports LorroZa.Core.Licensing

Namespace Services.Licensing

  ''' <summary>
  ''' Provides a timer task that audits and updates product licenses.
  ''' </summary>
  Partial Friend NotInheritable Class LicensingTimerTask

    ''' <summary>
    ''' The log is shared and static, so the debug checks below follow the logger's level for this
    ''' type.
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of LicensingTimerTask)

    ''' <summary>
    ''' The constructor is private, so this shared instance is the only one; Start and Update both
    ''' work on it.
    ''' </summary>
    Private Shared ReadOnly Task As LicensingTimerTask = New LicensingTimerTask()

    ''' <summary>
    ''' Context is assigned only by Start, so Update does nothing through the null-conditional call
    ''' until Start has run.
    ''' </summary>
    Private Context As ITimerCallbackContext

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Starts the <see cref="LicensingTimerTask"/>.
    ''' </summary>
    ''' <remarks>
    ''' The timer will start 5 seconds after the method is called.
    ''' </remarks>
    Friend Shared Sub Start()
      Dim startIn = New TimeSpan(0, 0, 5)
      ' The period comes from the Interval setting in minutes: an Interval of 60 gives a period of
      ' one hour, which is the repeat time after the first run five seconds from now.
      Dim period = Task.GetPeriod()

      ' The callback is bound to the shared instance, so each timer tick runs LicensingTask on it.
      Task.Context = TaskManager.StartTimer(AddressOf Task.LicensingTask, Nothing, startIn, period)
      If Log.IsDebugEnabled Then
        Log.Debug("Task started!")
      End If
    End Sub

    ''' <summary>
    ''' Updates the existing <see cref="LicensingTimerTask"/>.
    ''' </summary>
    Friend Shared Sub Update()
      ' Update next start.
      Task.Context?.Change(Task.GetPeriod())
    End Sub

    ' The timer's callback.
    Private Sub LicensingTask(state As Object)
      ' Each tick runs one full Inquire, Issue and Confirm cycle.
      UpdateLicenses()
    End Sub

    Private Sub UpdateLicenses()
      ' Any exception from client creation or from the cycle is recorded after the Try block as a
      ' licensing event and a notification, each in one new data session; a clean cycle exits
      ' without writing anything.
      Dim exception As Exception = Nothing
      Try
        ' CreateClient returns Nothing when the task is disabled, the environment is released, or
        ' the client or instance ID is blank; that tick is then skipped.
        Dim client = CreateClient()
        If client IsNot Nothing Then
          UpdateLicenses(client)
        End If
      Catch ex As Exception
        exception = ex
        If Log.IsDebugEnabled Then
          Log.Debug("Licening task failed.", ex)
        End If
      End Try

      If exception Is Nothing Then
        Exit Sub
      End If
      Using New DataSession()
        LicensingEvent.AddError(exception, "Licening task failed.", Nothing)
        LicensingNotification.Send()
      End Using
    End Sub

    '=================
    ' Update Licenses
    '=================

    Private Sub UpdateLicenses(client As Core.Elixir.ElixirClient)
      ' AndAlso short-circuits, so Issue is called only when Inquire reports updates, and Confirm
      ' only when Issue reports that every issued license was applied.
      If Inquire(client) AndAlso Issue(client) Then
        Confirm(client)
      End If
    End Sub

    Private Function Inquire(client As Core.Elixir.ElixirClient) As Boolean
      ' When any registered product has no license, the Inquire call is skipped and Issue is
      ' requested at once.
      If HasUnlicensed() Then
        If Log.IsDebugEnabled Then
          Log.Debug("Found unlicensed product.")
        End If
        Return True
      End If

      If Log.IsDebugEnabled Then
        Log.Debug("Calling Inquire ...")
      End If

      Dim result As Core.Elixir.ElixirResult = Nothing
      If Not client.TryHttpGet(Core.Elixir.ElixirAction.Inquire, result) Then
        If Log.IsDebugEnabled Then
          Log.DebugFormat("{0}", result.Content)
        End If
        Return False
      End If

      Dim updates As Boolean
      ' Boolean.TryParse accepts only "True" or "False", with any case and surrounding white
      ' space; any other content is recorded as an error event and stops the cycle.
      If Not Boolean.TryParse(result.Content, updates) Then
        If Log.IsDebugEnabled Then
          Log.DebugFormat("Inquire failed: Invalid result: {0}", result.Content)
        End If
        Using New DataSession()
          LicensingEvent.AddError("Inquire failed: Invalid result: {0}", result.Content)
          LicensingNotification.Send()
        End Using
        Return False
      End If

      result.Warnings?.ForEach(Sub(text) Log.WarnFormat("Inquire: {0}", text))
      If updates Then
        If Log.IsDebugEnabled Then
          Log.Debug("Inquire: License updates found.")
        End If
      Else
        If Log.IsDebugEnabled Then
          Log.Debug("Inquire: No license updates found.")
        End If
        Using New DataSession()
          ' The success event is written only when no recent success exists, so an unchanged
          ' server does not add an event on every tick.
          If Not LicensingEvent.HasRecentSuccess() Then
            LicensingEvent.AddSuccess("Inquire: No license updates found.", Nothing)
          End If
        End Using
      End If

      Return updates
    End Function

    Private Function Issue(client As Core.Elixir.ElixirClient) As Boolean
      If Log.IsDebugEnabled Then
        Log.Debug("Calling Issue ...")
      End If

      Dim result As Core.Elixir.ElixirResult = Nothing
      If Not client.TryHttpPost(Core.Elixir.ElixirAction.Issue, result) Then
        If Log.IsDebugEnabled Then
          Log.DebugFormat("{0}", result.Content)
        End If
        Return False
      End If

      result.Warnings?.ForEach(Sub(text) Log.WarnFormat("Issue: {0}", text))
      ' Decode failures propagate to UpdateLicenses, which records them. Removal runs before the
      ' warning check, so products missing from the issued set lose their licenses even when
      ' warnings stop the apply step.
      Dim licenses = Core.Elixir.ElixirLicenseCollection.Decode(result.Content)

      ' Remove unlicensed products.
      RemoveLicenses(licenses)

      Dim applied As Boolean
      ' When the server sends warnings, applied keeps its default of False, so Confirm is not
      ' called for this cycle.
      If result.Warnings Is Nothing Then
        applied = ApplyLicenses(licenses)
      End If

      ' With an empty collection and no warnings, ApplyLicenses returns True because its loop
      ' never runs. Confirm is then still called, after RemoveLicenses has cleared every
      ' registered product.
      If licenses.Count <= 0 Then
        Log.Warn("Issue: No licenses were issued.")
      ElseIf Log.IsDebugEnabled Then
        If applied Then
          Log.Debug("Issue: Successfully applied all issued licenses.")
        Else
          Log.Debug("Issue: Unable to apply all issued licenses.")
        End If
      End If

      Return applied
    End Function

    Private Sub Confirm(client As Core.Elixir.ElixirClient)
      If Log.IsDebugEnabled Then
        Log.Debug("Calling Confirm ...")
      End If

      Dim result As Core.Elixir.ElixirResult = Nothing
      ' On a failed post, no success event is written and the cycle ends quietly; the client's
      ' error callback handles any reporting.
      If Not client.TryHttpPost(Core.Elixir.ElixirAction.Confirm, result) Then
        If Log.IsDebugEnabled Then
          Log.DebugFormat("{0}", result.Content)
        End If
        Exit Sub
      End If

      result.Warnings?.ForEach(Sub(text) Log.WarnFormat("Confirm: {0}", text))
      If Log.IsDebugEnabled Then
        Log.Debug("Confirm succeeded!")
      End If

      Using New DataSession()
        LicensingEvent.AddSuccess("Successfully applied all issued licenses.", Nothing)
      End Using
    End Sub

    '===============
    ' Configuration
    '===============

    Private Function CreateClient() As Core.Elixir.ElixirClient
      ' The session covers the settings load, ElixirData.Create, and the events written for
      ' missing IDs.
      Using New DataSession()
        Dim settings = GetSettings()
        If Not settings.Enabled Then
          If Log.IsDebugEnabled Then
            Log.Debug("Task not enabled!")
          End If
          Return Nothing
        End If
        If settings.Released Then
          If Log.IsDebugEnabled Then
            Log.Debug("Environment has been released!")
          End If
          Return Nothing
        End If

        Dim data = Core.Elixir.ElixirData.Create()
        If String.IsNullOrWhiteSpace(data.ClientID) Then
          If Log.IsDebugEnabled Then
            Log.Debug("Client ID not configured!")
          End If
          LicensingEvent.AddError(My.Resources.LICENSE_KEY_NOT_APPLIED, Nothing)
          Return Nothing
        End If

        If String.IsNullOrWhiteSpace(data.InstanceID) Then
          If Log.IsDebugEnabled Then
            Log.Debug("Instance ID not configured!")
          End If
          LicensingEvent.AddError(My.Resources.LICENSE_KEY_NOT_APPLIED, Nothing)
          ' Exit Function returns the default value, Nothing, just like the client ID check above.
          Exit Function
        End If

        Dim endpoint = settings.ServerURL
        ' The error callback opens its own data session, because it runs during later HTTP calls,
        ' after this Using block has ended.
        Return New Core.Elixir.ElixirClient(endpoint, data,
          Sub(ex As Exception, message As String, url As String)
            Using New DataSession()
              LicensingEvent.AddError(ex, message, url)
              LicensingNotification.Send()
            End Using
          End Sub)
      End Using
    End Function

    Private Function GetPeriod() As TimeSpan
      Dim period = TimeSpan.FromMinutes(GetSettings().Interval)
      If Log.IsDebugEnabled Then
        Log.DebugFormat("Period: {0}", period)
      End If
      Return period
    End Function

    Private Function GetSettings() As Core.Licensing.LicensingSettings
      Using New DataSession()
        Return Core.Licensing.LicensingSettings.Load()
      End Using
    End Function

    ''' <summary>
    ''' Returns True on the first product with no license object; with no registered products it
    ''' returns False.
    ''' </summary>
    Private Function HasUnlicensed() As Boolean
      For Each product In ProductRegistry.GetProducts()
        If product.License Is Nothing Then
          Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Same removal as the import task: every product whose ID is not in the issued set has its
    ''' LicenseData cleared, then its in-memory license.
    ''' </summary>
    Private Sub RemoveLicenses(licenses As Core.Elixir.ElixirLicenseCollection)
      Dim licensed = New HashSet(Of Guid)(From lic In licenses Select lic.ProductID)
      For Each product In ProductRegistry.GetProducts()
        If licensed.Contains(product.ID) Then
          Continue For
        End If

        If Log.IsDebugEnabled Then
          Log.DebugFormat("Removing {0} license ...", product.Name)
        End If
        Using New DataSession()
          Dim data = Core.Licensing.LicenseData.Load(product.ID)
          If data IsNot Nothing Then
            data.Clear()
          End If
        End Using
        If product.ClearLicense() Then
          Log.WarnFormat("Removed {0} license.", product.Name)
        End If
      Next
    End Sub

    Private Function ApplyLicenses(licenses As Core.Elixir.ElixirLicenseCollection) As Boolean
      ' Starts as True, so an empty collection counts as fully applied.
      Dim result = True

      For Each elixir In licenses
        If Log.IsDebugEnabled Then
          Log.DebugFormat("Applying {0} license ...", elixir.ProductName)
        End If
        Using New DataSession()
          Dim inbound As Sydatra.Core.Licensing.License = Nothing, product As Product = Nothing
          If Not TryApplyLicense(elixir.LicenseXML, inbound, product) Then
            ' A Nothing product means either the product is not registered or License.Create threw
            ' before the lookup; both are skipped without marking the result as failed.
            If product Is Nothing Then
              Continue For
            End If
            result = False
            Continue For
          End If

          Dim data = Core.Licensing.LicenseData.Load(inbound.Product.ID)
          ' A missing data row is logged and skipped but does not set result to False, so the
          ' license still counts as applied.
          If data Is Nothing Then
            If Log.IsDebugEnabled Then
              Log.Debug("License data not found. Product not installed.")
            End If
            Continue For
          End If

          data.Issued = inbound.Issued
          data.Expiration = inbound.Expiration
          data.SetStringContent(elixir.LicenseXML)
          Dim status = product.GetStatus()
          data.SetStatus(status.Code, status.Message)
          Log.InfoFormat("Applied {0} license.", inbound.Product.Name)
        End Using
      Next

      Return result
    End Function

    ''' <summary>
    ''' The flow matches the import task's TryApplyLicense, but failures are written as licensing
    ''' events with a notification, each in its own data session, instead of task messages.
    ''' </summary>
    Private Function TryApplyLicense(xml As String, ByRef inbound As Sydatra.Core.Licensing.License, ByRef product As Product) As Boolean
      Dim result As Exception = Nothing
      Try
        inbound = Sydatra.Core.Licensing.License.Create(xml)

        product = ProductRegistry.GetProduct(inbound.Product.ID)
        If product Is Nothing Then
          If Log.IsDebugEnabled Then
            Log.DebugFormat("Product not found: {0}", inbound.Product.Name)
          End If
          Return False
        End If

        Dim validateError As Exception = Nothing
        Try
          ComplianceValidator.Validate(inbound)
          product.ApplyLicense(inbound)
          Return True
        Catch ex As Exception
          validateError = ex
          If Log.IsDebugEnabled Then
            Log.Debug("Inbound license is not valid.", ex)
          End If
        End Try
        ' An inbound license that fails validation still replaces the current one unless the
        ' product's current status is Void.
        If product.GetStatus().Code <> LicenseStatus.Void Then
          product.ApplyLicense(inbound)
          Return True
        End If

        If validateError IsNot Nothing Then
          Using New DataSession()
            LicensingEvent.AddError(validateError, String.Format("Unable to apply {0} license.", product.Name), Nothing)
            LicensingNotification.Send()
          End Using
        End If
      Catch ex As Exception
        result = ex
        If Log.IsDebugEnabled Then
          Log.Debug("Failed to apply license.", ex)
        End If
      End Try
      ' Only errors from the outer Try reach here, such as License.Create or the second
      ' ApplyLicense throwing; validation errors were already reported above.
      If result IsNot Nothing Then
        Using New DataSession()
          LicensingEvent.AddError(result, "Failed to apply license.", Nothing)
          LicensingNotification.Send()
        End Using
      End If

      Return False
    End Function

  End Class

End Namespace
