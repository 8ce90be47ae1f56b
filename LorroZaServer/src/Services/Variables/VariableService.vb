' Exposes add, load, save and delete operations for system variables, translating between
' VariableDTO objects and SystemVariable entities. Add and save first pass the DTO through
' Validate, which trims fields in place, so later steps see the trimmed name and value. Lookups go
' through the Load overloads, which turn a missing entity into an EntityNotFound error. Saving
' applies changes inline unless the value changes and a rule set exists for the variable edit
' event, in which case a background task does the update; deletion is handed to a task.
Imports Sydatra.Rules
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports LorroZa.Core.Variables
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Variables

Namespace Services.Variables
Friend NotInheritable Class VariableService
    Inherits ServiceHost(Of IVariableService, VariableService)
    Implements IVariableService


#Region " Service Operations "


    <SessionOperation()>
    Friend Function AddVariable(src As VariableDTO) As ServiceResponse(Of Guid?) Implements IVariableService.AddVariable
        Validate(src)

        ' The uniqueness check runs after Validate, so it tests the trimmed name.
        If Core.Variables.SystemVariable.Exists(src.Name) Then Throw New ServiceException(ServiceErrorCodes.InvalidInput, "Name must be unique.")

        Dim variable As New SystemVariable(src.Name, src.Type, src.Value)
        variable.Description = src.Description

        variable.Persist()

        Return New ServiceResponse(Of Guid?)(variable.ID)
    End Function

    <ServiceOperation()>
    Friend Function DeleteVariables(varIDs As Sydatra.Services.Collections.GuidCollection) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IVariableService.DeleteVariables
        Dim task = DeleteVariablesTask.Run(varIDs)
        Return New ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(task)
    End Function

    <SessionOperation()>
    Friend Function LoadVariable(varID As Guid) As ServiceResponse(Of VariableDTO) Implements IVariableService.LoadVariable
        Dim dto = Convert(Load(varID))
        Return New ServiceResponse(Of VariableDTO)(dto)
    End Function

    <SessionOperation()>
    Friend Function LoadVariableByName(name As String) As ServiceResponse(Of VariableDTO) Implements IVariableService.LoadVariable
        Dim dto = Convert(Load(name))
        Return New ServiceResponse(Of VariableDTO)(dto)
    End Function

    <SessionOperation()>
    Friend Function SaveVariable(src As VariableDTO) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IVariableService.SaveVariable
        Validate(src)

        ' The DTO must carry an ID; a Nothing ID fails at .Value before any lookup.
        Dim variable As SystemVariable = Load(src.ID.Value)

        ' The comparison ignores case, so renaming "rate" to "Rate" skips the Exists check and the
        ' variable does not clash with its own name.
        If Not String.Equals(src.Name, variable.Name, StringComparison.OrdinalIgnoreCase) AndAlso SystemVariable.Exists(src.Name) Then Throw New ServiceException(ServiceErrorCodes.InvalidInput, "Name must be unique.")

        Dim ruleSet As Sydatra.Rules.RuleSet = Nothing

        ' The ordinal, case-sensitive comparison means only a changed value fetches rules. If only
        ' the name, description or type change, ruleSet stays Nothing and the update runs inline.
        ' A Nothing result from the cache also runs inline.
        If Not String.Equals(src.Value, variable.Value) Then ruleSet = GetRuleSet(LorroZa.Services.Rules.RuleEvent.Variable.Edit)

        'Run inline as no rules
        If ruleSet Is Nothing Then
            'Update properties
            variable.Name = src.Name
            variable.Description = src.Description
            variable.Type = src.Type
            variable.SetValue(src.Value)

            ' A Nothing task tells the caller the change was applied synchronously.
            Return New ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(Nothing)
        End If

        'Run as a background task
        Dim task = UpdateVariableTask.Run(ruleSet, src)

        Return New ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(task)
    End Function
#End Region

#Region " Private "
    Private Shared Function Convert(src As SystemVariable) As VariableDTO
        Return New VariableDTO() With {
             .ID = src.Id,
             .Name = src.Name,
             .Description = src.Description,
             .Type = src.Type,
             .Value = src.Value,
             .CreatedBy = src.CreatedBy,
             .CreatedDate = src.CreatedDate,
             .ChangedBy = src.ChangedBy,
             .ChangedDate = src.ChangedDate
        }
    End Function

    ''' <summary>
    ''' Wraps any cache failure as a ServerException. A RuleException also carries its tags over to
    ''' the new exception.
    ''' </summary>
    Private Shared Function GetRuleSet(scriptID As Guid) As Sydatra.Rules.RuleSet
        Try
            Return RuleSetCache.Instance.GetRuleSet(scriptID)
        Catch ex As Sydatra.Rules.RuleException
            Throw New ServiceException(ex, ServiceErrorCodes.ServerException, ex.Message).AddTags(ex.Tags)
        Catch ex As Exception
            Throw New ServiceException(ex, ServiceErrorCodes.ServerException, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both Load overloads share one contract: return the entity or throw EntityNotFound, so
    ''' callers never see Nothing.
    ''' </summary>
    Private Shared Function Load(varID As Guid) As SystemVariable
        Dim variable = SystemVariable.Load(varID)

        If variable Is Nothing Then Throw New ServiceException(ServiceErrorCodes.EntityNotFound, "Variable not found.")

        Return variable

    End Function

    Private Shared Function Load(name As String) As SystemVariable
        Dim variable = SystemVariable.Load(name)

        If variable Is Nothing Then Throw New ServiceException(ServiceErrorCodes.EntityNotFound, "Variable not found.")

        Return variable

    End Function

    ''' <summary>
    ''' Mutates the DTO, trimming Name, Description and Value, so callers keep the normalized
    ''' strings.
    ''' </summary>
    Private Shared Sub Validate(src As VariableDTO)

        'Name
        If String.IsNullOrWhiteSpace(src.Name) Then Throw New ServiceException(ServiceErrorCodes.InvalidInput, "Name is required.")
        ' Trimming before the length check means surrounding spaces don't count: "  abc  " becomes
        ' "abc", length 3.
        src.Name = src.Name.Trim()
        If src.Name.Length > 50 Then Throw New ServiceException(ServiceErrorCodes.InvalidInput, "Name must be 50 characters or less.")
        If Not SystemVariable.Pattern.IsMatch(src.Name) Then Throw New ServiceException(ServiceErrorCodes.InvalidInput, SystemVariable.Pattern.GetMessage("Name"))

        'Description
        If Not String.IsNullOrWhiteSpace(src.Description) Then
            ' Description is optional; a null or whitespace-only description skips trimming and
            ' the length check.
            src.Description = src.Description.Trim()
            If src.Description.Length > 1000 Then Throw New ServiceException(ServiceErrorCodes.InvalidDescription, "Description must be 1000 characters or less.")
        End If

        'Value
        If String.IsNullOrWhiteSpace(src.Value) Then Throw New ServiceException(ServiceErrorCodes.InvalidValue, "Value is required.")
        ' The stored value is this trimmed string; the parsed results below are discarded and only
        ' prove the text parses.
        src.Value = src.Value.Trim()
        ' Only Boolean, Date and Number are type-checked; any other type accepts any non-blank
        ' value.
        Select Case src.Type
            Case VariableType.Boolean
                Dim b As Boolean
                ' Boolean.TryParse accepts "true" or "false" in any case, so "Yes" or "1" is
                ' rejected.
                If Not Boolean.TryParse(src.Value, b) Then Throw New ServiceException(ServiceErrorCodes.InvalidValue, "Must be a valid boolean.")
            Case VariableType.Date
                Dim d As Date
                ' Date.TryParse uses the current culture, so whether "03/04/2024" passes and what
                ' it means depends on the server's culture.
                If Not Date.TryParse(src.Value, d) Then Throw New ServiceException(ServiceErrorCodes.InvalidValue, "Must be a valid date.")
            Case VariableType.Number
                Dim num As Decimal
                If Not Decimal.TryParse(src.Value, num) Then Throw New ServiceException(ServiceErrorCodes.InvalidValue, "Must be a valid number.")
        End Select

    End Sub
#End Region


End Class
End Namespace
