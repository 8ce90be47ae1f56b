Imports Sydatra.Core.Licensing
Imports LorroZa.Core.Elixir
Imports LorroZa.Core.Licensing

Namespace Services.Licensing
Friend NotInheritable Class UpdateLicensesTask
    Inherits Sydatra.Server.Services.Tasks.ServiceTask
#Region "Main"
    ''' <summary>
    ''' Created in Init and used by the Inquire, Issue and Confirm calls, so Init must run before
    ''' Update.
    ''' </summary>
    Private Client As ElixirClient

    ''' <summary>
    ''' The constructor is private, so a task can only be created and started through Run.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a task, starts UpdateLicenses on it and returns a DTO that holds only the task Id.
    ''' The one-argument overload of UpdateLicenses is the one that fits the RunTask delegate.
    ''' </summary>
    Friend Shared Function Run() As Sydatra.Services.Tasks.TaskDTO
        Dim task As New UpdateLicensesTask()
        Call task.RunTask(AddressOf task.UpdateLicenses, Nothing)
        Return New Sydatra.Services.Tasks.TaskDTO(task.Id)
    End Function

    Private Sub UpdateLicenses(state As Object)
        ' The whole update runs inside an ElixirLock. Its Using block disposes the lock even when
        ' the update throws.
        Using New ElixirLock(AddressOf SetAction)
            Call UpdateLicenses()
        End Using
    End Sub

    Private Sub UpdateLicenses()
        Dim exception As Exception = Nothing
        ' The five base steps are Init, Inquire, Issue, Confirm and the final step below. The step
        ' methods advance past any step they skip, so the progress count still adds up on early
        ' exits.
        Call Me.AddSteps(5)

        Try
            Call Me.Init()
            Call Me.NextStep()
            Call Me.Update()
            Call Me.NextStep()
        Catch ex As Sydatra.Server.Services.Tasks.TaskException
            exception = ex
            Call Me.AddError(ex.Message)
        Catch ex As Exception
            exception = ex
            Call Log.Error("Failed to update licenses.", ex)
        End Try

        If exception IsNot Nothing Then
            ' LicensingEvent writes are always wrapped in their own DataSession in this class.
            Using New Sydatra.Data.DataSession()
                Call LicensingEvent.AddError(exception, "Failed to update licenses.")
            End Using
            Me.Failed = True
        End If
    End Sub

    Private Sub Init()
        Using New Sydatra.Data.DataSession()
            Dim data = ElixirData.Create()
            ' A missing ClientID or InstanceID means no license key has been applied, so the task
            ' is failed before any server call is made.
            If String.IsNullOrWhiteSpace(data.ClientID) Then Call FailTask(My.Resources.Resources.LICENSE_KEY_NOT_APPLIED)
            If String.IsNullOrWhiteSpace(data.InstanceID) Then Call FailTask(My.Resources.Resources.LICENSE_KEY_NOT_APPLIED)
            Dim settings = LicensingSettings.Load()
            ' Released settings stop the run, because licenses that are not reserved cannot be
            ' applied.
            If settings.Released Then
                Call Me.AddError("Licenses cannot be applied.")
                Call Me.FailTask("Licenses have not been reserved.")
            End If

            ' The client's error callback opens its own DataSession, because it may run outside
            ' the session of this method.
            Me.Client = New ElixirClient(settings.ServerURL, data, Sub(ex, message, url)
                                                                       Using New Sydatra.Data.DataSession()
                                                                           Call LicensingEvent.AddError(ex, message, url)
                                                                       End Using
                                                                   End Sub)
        End Using
    End Sub

    Private Sub Update()
        Call Me.SetAction("Updating licenses ...")
        ' Each stage runs only if the one before it returned True: Inquire, then Issue, then
        ' Confirm.
        If (Me.InquireStep()) Then
            If (Me.IssueStep()) Then
                Call Me.ConfirmStep()
            End If
        End If
    End Sub

#Region "Inquire"
    Private Function InquireStep() As Boolean
        Try
            Dim check = Me.Inquire()
            ' When there is nothing to do, NextStep(2) skips the Issue and Confirm steps. The
            ' Finally block then counts the Inquire step, so three steps are used in total.
            If Not check Then Call Me.NextStep(2)
            Return check
        Finally
            Call Me.NextStep()
        End Try
    End Function

    Private Function Inquire() As Boolean
        ' If any registered product has no license, the server is not asked and issuing goes ahead
        ' at once.
        If (Me.HasUnlicensed()) Then
            Call Me.AddInfo("Found unlicensed product.")
            Return True
        End If

        Call Me.SetInfo("Calling Inquire ...")
        Dim result As ElixirResult = Nothing
        If (Not Me.Client.TryHttpGet(ElixirAction.Inquire, result)) Then
            Call Me.AddError(result.Content)
            Return False
        End If

        Dim check As Boolean
        ' The response content must parse as "True" or "False". Anything else is reported as an
        ' error, and nothing is issued.
        If Not Boolean.TryParse(result.Content, check) Then
            Using New Sydatra.Data.DataSession()
                Call Me.AddError("Inquire failed: Invalid result: {0}", result.Content)
                Call LicensingEvent.AddError("Inquire failed: Invalid result: {0}", result.Content)
            End Using
            Return False
        End If
        Call result.Warnings?.ForEach(Sub(text) Call Me.AddWarn(text))

        If (check) Then
            Call Me.AddInfo("License updates found.")
        Else
            Call Me.AddInfo("No license updates found.")
            Using New Sydatra.Data.DataSession()
                ' A success event for "no updates" is only added when
                ' LicensingEvent.HasRecentSuccess reports none.
                If Not LicensingEvent.HasRecentSuccess() Then
                    Call LicensingEvent.AddSuccess("Inquire: No license updates found.")
                End If
            End Using
        End If

        Return check
    End Function
#End Region

#Region "Issue"
    Private Function IssueStep() As Boolean
        Try
            Dim check = Me.Issue()
            ' On failure the Confirm step is skipped. Either way, the Finally block counts the
            ' Issue step.
            If Not check Then Call Me.NextStep()
            Return check
        Finally
            Call Me.NextStep() ' step is inside of the issue method
        End Try
    End Function

    Private Function Issue() As Boolean
        Call Me.SetInfo("Calling Issue ...")
        Dim result As ElixirResult = Nothing
        If (Not Me.Client.TryHttpPost(ElixirAction.Issue, result)) Then
            Call Me.AddError(result.Content)
            Return False
        End If
        Call result.Warnings?.ForEach(Sub(text) Call Me.AddWarn(text))

        Dim licenses = ElixirLicenseCollection.Decode(result.Content)
        ' Adds one step for RemoveLicenses plus one for each issued license. For example, 3
        ' licenses add 4 steps, which NextStep after RemoveLicenses and once per license in
        ' ApplyLicenses then use up.
        Call Me.AddSteps(licenses.Count + 1)

        ' Products missing from the issued set lose their licenses before the new ones are
        ' applied.
        Call Me.RemoveLicenses(licenses)
        Call Me.NextStep()

        Dim check = False
        ' Licenses are applied only when the Issue response has no warnings. Otherwise check stays
        ' False, and Confirm is not called.
        If result.Warnings Is Nothing Then check = Me.ApplyLicenses(licenses)

        ' An empty collection makes ApplyLicenses return True. Even so, this branch reports a
        ' warning, and the method returns True, so Confirm still runs.
        If licenses.Count <= 0 Then
            Call Me.AddWarn("No licenses were issued.")
        ElseIf check Then
            Call Me.AddInfo("Successfully applied all issued licenses.")
        Else
            Call Me.AddWarn("Unable to apply all issued licenses.")
        End If

        Return check
    End Function
#End Region

#Region "Confirm"
    Private Sub ConfirmStep()
        Try
            Call Me.Confirm()
        Finally
            Call Me.NextStep()
        End Try
    End Sub

    Private Sub Confirm()
        Call Me.SetInfo("Calling Confirm ...")
        Dim result As ElixirResult = Nothing
        If (Not Me.Client.TryHttpPost(ElixirAction.Confirm, result)) Then
            Call Me.AddError(result.Content)
            Exit Sub
        End If
        Call result.Warnings?.ForEach(Sub(text) Call Me.AddWarn(text))

        Call Me.AddInfo("Confirm succeeded.")
        Using New Sydatra.Data.DataSession()
            Call LicensingEvent.AddSuccess("Successfully applied all issued licenses.")
        End Using
    End Sub
#End Region

#End Region

#Region "Apply"
    Private Function HasUnlicensed() As Boolean
        For Each product In ProductRegistry.GetProducts()
            If (product.License Is Nothing) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The result turns False only when a license belongs to a known product but could not be
    ''' applied. A license for an unregistered product, or one whose XML failed to parse, does not
    ''' make the run fail.
    ''' </summary>
    Private Function ApplyLicenses(licenses As ElixirLicenseCollection) As Boolean
        Dim check = True

        For Each license In licenses
            Call Me.SetAction("Applying {0} license ...", license.ProductName)
            Using New Sydatra.Data.DataSession()
                Dim inbound As License = Nothing
                Dim product As Product = Nothing
                Dim applied = Me.TryApplyLicense(license.LicenseXML, inbound, product)

                If Not applied Then
                    If product IsNot Nothing Then check = False
                Else
                    ' The stored LicenseData is updated with the issue date, the expiration date,
                    ' the raw XML and the product's status after the license was applied.
                    Dim data = Sydatra.Data.Entities.PersistableBase(Of LicenseData, Guid).Load(inbound.Product.ID)
                    If inbound IsNot Nothing Then
                        data.Issued = inbound.Issued
                        data.Expiration = inbound.Expiration
                        data.SetStringContent(license.LicenseXML)

                        Dim status = product.GetStatus()
                        data.SetStatus(status.Code, status.Message)
                        ' A status other than Valid still counts as applied, but it is reported as
                        ' a warning together with the status message.
                        If status.Code = LicenseStatus.Valid Then
                            Call Me.AddInfo("Successfully applied {0} license.", inbound.Product.Name)
                        Else
                            Dim message = Me.CreateWarn("Applied {0} license with warning:", inbound.Product.Name)
                            Call Me.AddMessage(message.AddWarn(status.Message))
                        End If
                    End If
                End If
            End Using

            Call Me.NextStep()
        Next

        Return check
    End Function

    Private Sub RemoveLicenses(licenses As ElixirLicenseCollection)
        ' Issued product IDs go into a set so that each registered product is checked in constant
        ' time.
        Dim ids As New System.Collections.Generic.HashSet(Of Guid)(From lic In licenses Select lic.ProductID)

        For Each product In ProductRegistry.GetProducts()
            If ids.Contains(product.ID) Then Continue For

            Using New Sydatra.Data.DataSession()
                Dim data = Sydatra.Data.Entities.PersistableBase(Of LicenseData, Guid).Load(product.ID)
                If (data IsNot Nothing) Then data.Clear()
            End Using

            ' A warning is added only when ClearLicense returns True.
            If (product.ClearLicense()) Then Call Me.AddWarn("Removed {0} license.", product.Name)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the inbound license was applied. Both ByRef outputs are set as far as
    ''' parsing got, so the caller can tell an unknown product (product is Nothing) from a rejected
    ''' license.
    ''' </summary>
    Private Function TryApplyLicense(xml As String, ByRef inbound As Sydatra.Core.Licensing.License, ByRef product As Sydatra.Core.Licensing.Product) As Boolean
        Dim exception As Exception = Nothing
        Try
            ' find product
            inbound = Sydatra.Core.Licensing.License.Create(xml)
            product = Sydatra.Core.Licensing.ProductRegistry.GetProduct(inbound.Product.ID)
            If (product Is Nothing) Then
                If (Log.IsDebugEnabled) Then Log.DebugFormat("Product not found: {0}", inbound.Product.Name)
                Return False
            End If

            ' validate inbound license
            Dim invalid As Exception = Nothing
            Try
                Call Sydatra.Core.Licensing.ComplianceValidator.Validate(inbound)
                Call product.ApplyLicense(inbound) ' valid
                Return True
            Catch ex As Exception
                If (Log.IsDebugEnabled) Then Call Log.Debug("Inbound license is not valid.", ex)
                invalid = ex
            End Try
            ' A license that fails validation is still applied when the product's current status
            ' is not Valid. For example, a product whose license has expired takes the inbound
            ' license even if that one also fails the compliance check.
            If (product.GetStatus().Code <> LicenseStatus.Valid) Then
                Call product.ApplyLicense(inbound) ' more valid
                Return True
            End If
            ' Reached only when validation failed and the current license is Valid. The current
            ' license is kept, and the failure is reported.
            If (Not invalid Is Nothing) Then
                Dim message = Me.CreateWarn("Unable to apply {0} license:", product.Name)
                Call Me.AddMessage(message.AddWarn(invalid.Message))
                Call LicensingEvent.AddError(invalid, String.Format("Unable to apply {0} license.", product.Name))
            End If
        Catch ex As Exception
            exception = ex
            Call Log.Warn("Failed to apply license.", ex)
            Call Me.AddMessage(Me.CreateError("Failed to apply license:").AddError(ex.Message))
        End Try

        ' Parse and apply exceptions are saved as a licensing event outside the Try block. The
        ' method then returns False.
        If (exception IsNot Nothing) Then Call LicensingEvent.AddError(exception, "Failed to apply license.")
        Return False
    End Function
#End Region

End Class
End Namespace
