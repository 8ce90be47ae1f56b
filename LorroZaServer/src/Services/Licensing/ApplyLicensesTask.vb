Imports System.IO
Imports System.Text
Imports System.Threading
Imports Sydatra.Core.Licensing
Imports Sydatra.Data
Imports Sydatra.Server
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Licensing

Namespace Services.Licensing

  ''' <summary>
  ''' Provides a task for processing imports.
  ''' </summary>
  Friend NotInheritable Class ApplyLicensesTask : Inherits ServiceTask

    ''' <summary>
    ''' Represents the import contract.
    ''' </summary>
    Private ReadOnly Request As ImportRequest

    ''' <summary>
    ''' The request is kept for the whole run because LoadLicenses and its helpers read
    ''' Request.FilePath from the worker callback, after Run has already returned.
    ''' </summary>
    Private Sub New(request As ImportRequest)
      Me.Request = request
    End Sub

    ''' <summary>
    ''' Queues the task.
    ''' </summary>
    ''' <param name="request">
    ''' The import request.
    ''' </param>
    Friend Shared Function Run(request As ImportRequest) As TaskDTO
      ' The constructor is private, so every import goes through Run: the task is created, queued,
      ' and its Id is returned at once while ApplyLicenses(Object) runs on the task's worker.
      Dim task As New ApplyLicensesTask(request)
      task.RunTask(AddressOf task.ApplyLicenses, Nothing)
      Return New TaskDTO(task.Id)
    End Function

    Private Sub ApplyLicenses(state As Object)
      ' Apply 1 lock for whole import process.
      Using New Core.Elixir.ElixirLock(AddressOf SetAction)
        ' Because the lock is held by a Using block, it is released even when a step throws a
        ' TaskException.
        ApplyLicenses()
      End Using
    End Sub

    Private Sub ApplyLicenses()
      Dim settings As LicensingSettings
      Using New DataSession()
        settings = LicensingSettings.Load()
      End Using
      ' The check reads a fresh settings row in its own data session, so a release made since the
      ' task was queued is still seen here.
      If settings.Released Then
        AddError("Licenses cannot be applied.")
        FailTask("Licenses have not been reserved.")
      End If

      ' The two steps are the removal phase and the application phase; ApplyLicenses(collection)
      ' adds one more step per license on top of these.
      AddSteps(2)
      Dim isLicX As Boolean = False

      ' LoadLicenses sets isLicX through ByRef, and only for a .licx file; a .lic file leaves it
      ' False.
      Dim licenses = LoadLicenses(isLicX)

      ' Remove old licenses only for .licx files.
      If isLicX Then
        ' Every registered product missing from the file loses its license: with products A, B and
        ' C registered and a .licx holding A and B, C's LicenseData is cleared and C's license is
        ' cleared. A single .lic file leaves every other product untouched.
        RemoveLicenses(licenses)
      End If
      NextStep()

      ApplyLicenses(licenses)

      NextStep()
    End Sub

    Private Sub ApplyLicenses(licenses As Core.Elixir.ElixirLicenseCollection)
      ' Each license counts as one step, and NextStep runs after it whether or not it was applied,
      ' so progress still reaches the end when products are skipped.
      AddSteps(licenses.Count)
      For Each elixir In licenses
        AddInfo("Applying {0} license ...", elixir.ProductName)

        Using New DataSession()
          Dim inbound As Sydatra.Core.Licensing.License = Nothing, product As Product = Nothing
          If TryApplyLicense(elixir.LicenseXML, inbound, product) Then
            ' The LicenseData row is only updated when it already exists; if none is found, the
            ' license stays applied to the product but no result message is written.
            Dim data = LorroZa.Core.Licensing.LicenseData.Load(inbound.Product.ID)
            If data IsNot Nothing Then
              data.Issued = inbound.Issued
              data.Expiration = inbound.Expiration
              data.SetStringContent(elixir.LicenseXML)
              Dim status = product.GetStatus()
              data.SetStatus(status.Code, status.Message)
              ' A status code of Void is reported as a clean success; any other code is still
              ' recorded on the data row but shown as a warning with the status message.
              If status.Code = LicenseStatus.Void Then
                AddInfo("Successfully applied {0} license.", inbound.Product.Name)
              Else
                Dim message = CreateWarn("Applied {0} license with warning:", inbound.Product.Name)
                AddMessage(message.AddWarn(status.Message))
              End If
            End If
          End If
        End Using

        NextStep()
      Next
    End Sub

    Private Sub RemoveLicenses(licenses As Core.Elixir.ElixirLicenseCollection)
      ' The HashSet gives one lookup per registered product and collapses duplicate product IDs in
      ' the file.
      Dim licensed = New HashSet(Of Guid)(From lic In licenses Select lic.ProductID)
      For Each product In ProductRegistry.GetProducts()
        If licensed.Contains(product.ID) Then
          Continue For
        End If

        If Log.IsDebugEnabled Then
          Log.DebugFormat("Removing {0} license ...", product.Name)
        End If
        Using New DataSession()
          Dim data = LorroZa.Core.Licensing.LicenseData.Load(product.ID)
          If data IsNot Nothing Then
            data.Clear()
          End If
        End Using
        ' The stored LicenseData is cleared first, in its own session, and then the in-memory
        ' product license; the warning is logged only when ClearLicense returns True.
        If product.ClearLicense() Then
          Log.WarnFormat("Removed {0} license.", product.Name)
        End If
      Next
    End Sub

    Private Function LoadLicenses(ByRef isLicX As Boolean) As Core.Elixir.ElixirLicenseCollection
      Dim extension = Path.GetExtension(Request.FilePath)
      ' The extension is compared without regard to case, so ".LICX" and ".Lic" are accepted; any
      ' other extension ends the task.
      If String.Equals(extension, ".licx", StringComparison.OrdinalIgnoreCase) Then
        isLicX = True
        Return DecodeLicenses()
      ElseIf String.Equals(extension, ".lic", StringComparison.OrdinalIgnoreCase) Then
        Return InspectLicense()
      Else
        Throw New TaskException("File extension must be .lic or .licx.")
      End If
    End Function

    Private Function DecodeLicenses() As Core.Elixir.ElixirLicenseCollection
      Try
        Dim xml = File.ReadAllText(Request.FilePath, Encoding.UTF8)
        ' Any read or decode failure is logged, its message is added to the task, and it is
        ' rethrown as a TaskException with a fixed text.
        Return Core.Elixir.ElixirLicenseCollection.Decode(xml)
      Catch ex As Exception
        Log.Warn("Failed to decode licenses.", ex)
        AddError(ex.Message)
        Throw New TaskException("Failed to decode licenses.")
      End Try
    End Function

    Private Function InspectLicense() As Core.Elixir.ElixirLicenseCollection
      Try
        Dim result = New Core.Elixir.ElixirLicenseCollection()
        Dim xml = File.ReadAllText(Request.FilePath)
        ' Inspect is used only for the product ID and name; the raw XML is kept whole, so it is
        ' parsed a second time by License.Create inside TryApplyLicense.
        Dim lic = Sydatra.Core.Licensing.License.Inspect(xml)
        Dim elixir = New Core.Elixir.ElixirLicense With {
          .ProductID = lic.Product.ID,
          .ProductName = lic.Product.Name,
          .LicenseXML = xml
        }
        result.Add(elixir)
        Return result
      Catch ex As Exception
        Log.Warn("Failed to inspect license.", ex)
        AddError(ex.Message)
        Throw New TaskException("Failed to inspect license.")
      End Try
    End Function

    Private Function TryApplyLicense(xml As String, ByRef inbound As Sydatra.Core.Licensing.License, ByRef product As Product) As Boolean
      Try
        ' If Create throws, product is never assigned, so the caller sees False with product still
        ' Nothing.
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
          ' If validation or ApplyLicense throws, the error is kept and the product's current
          ' status decides what happens next.
          product.ApplyLicense(inbound)
          Return True
        Catch ex As Exception
          validateError = ex
          If Log.IsDebugEnabled Then
            Log.Debug("Inbound license is not valid.", ex)
          End If
        End Try
        ' A license that fails validation still replaces the current one when the product's
        ' existing status is anything other than Void. Only a product already at Void keeps its
        ' license, and it gets the warning and the licensing event.
        If product.GetStatus().Code <> LicenseStatus.Void Then
          product.ApplyLicense(inbound)
          Return True
        End If

        If validateError IsNot Nothing Then
          Dim message = CreateWarn("Unable to apply {0} license:", product.Name)
          AddMessage(message.AddWarn(validateError.Message))
          LicensingEvent.AddError(validateError, String.Format("Unable to apply {0} license.", product.Name), Nothing)
        End If
      Catch ex As Exception
        If Log.IsDebugEnabled Then
          Log.Debug("Failed to apply license.", ex)
        End If
        ' Errors from parsing, the registry lookup, or the second ApplyLicense call end up here as
        ' a task error message, and the function then returns False.
        AddMessage(CreateError("Failed to apply license:").AddError(ex.Message))
      End Try

      Return False
    End Function

  End Class

End Namespace
