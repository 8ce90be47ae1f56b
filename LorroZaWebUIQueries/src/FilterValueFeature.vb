' Edits the operator and value of one FilterUIO, typed by TValue, using the FilterInfo supplied by
' FilterModule. Load copies operators, auto-values and scalar functions from that info and the
' target into bindable properties, adding placeholder entries to the lists. Save writes the
' choices back to the target and resolves display names by id, and Validate warns when a value is
' missing. The value is kept as a string and converted to TValue on demand, and a failed
' conversion becomes Nothing. FilterInt64ValueFeature is the Int64 variant.
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services.Queries

Public Class FilterValueFeature(Of TValue)
    Inherits FilterFeature


    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    Private _filterInfo As FilterInfoDTO = Nothing
    Private _effectiveDataType As Type = Nothing


    Public Property AutoValueId As String
    Public Property AutoValues As New List(Of AutoValueDTO)
    Public Property Operators As New List(Of OperatorDTO)
    Public Property OperatorId As Integer
    Public Property OperatorIdDefault As Integer
    Public Property ScalarFunctionId As String
    Public Property ScalarFunctionName As String
    Public Property ScalarFunctions As New List(Of FunctionDTO)
    Public Property SupportsAutoValues As Boolean
    Public Property SupportsScalars As Boolean
    Public Property UseAutoValue As Boolean
    Public Property Value As String

    ''' <summary>
    ''' Excluded from JSON so the Type object is not serialized with the other public properties.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ValueType As Type
        Get
            Return GetType(TValue)
        End Get
    End Property

    Public Overrides Sub Load()
        MyBase.Load()
        Me.Operators = Me.FilterInfo.Operators
        ' A stored operator id that is not offered falls back to the first offered one; e.g.
        ' target id 7 with offered ids 1 and 2 loads as 1.
        Me.OperatorId = EnsureValidOperatorId(Me.Target.OperatorId)
        ' First() throws on an empty operator list, so Load needs at least one operator.
        Me.OperatorIdDefault = Me.FilterInfo.Operators.First().Id
        LoadAutoValues()
        LoadScalars()
        ' Runs last because it reads SupportsScalars and SupportsAutoValues, which the two calls
        ' above set.
        SetDialogHeight()
    End Sub

    Public Overrides Sub Save()
        ' Null-testing operators take no operand, so any typed value is dropped before saving.
        If IsNullOperator(Me.OperatorId) Then Me.Value = Nothing
        Me.Target.OperatorId = Me.OperatorId
        Me.Target.OperatorName = GetOperatorName(Me.OperatorId)
        ' The base GetVerse returns an empty string unless a subclass overrides it.
        Me.Target.Verse = GetVerse()
        SaveAutoValues()
        SaveScalars()
    End Sub

    Public Overrides Sub Validate()
        MyBase.Validate()
        Dim hasVal As Boolean = Not String.IsNullOrWhiteSpace(Me.Value)
        Dim isNullOp As Boolean = IsNullOperator(Me.OperatorId)
        Dim usesAutoVal As Boolean = Me.UseAutoValue
        ' A value may be omitted only when the operator tests for null or an auto-value is used.
        If hasVal = False AndAlso isNullOp = False AndAlso usesAutoVal = False Then
            Me.Errors.AddWarning("Value", "Value is required.", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' An id that is not in the operator list counts as not a null operator.
    ''' </summary>
    Protected Function IsNullOperator(id As Integer) As Boolean
        Dim result As Boolean = False
        For Each item As OperatorDTO In Me.FilterInfo.Operators
            If item.Id = id Then
                result = item.IsNullOperator
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing for an id that is not in the list.
    ''' </summary>
    Protected Function GetOperatorName(id As Integer) As String
        Dim name As String = Nothing
        For Each item As OperatorDTO In Me.FilterInfo.Operators
            If item.Id = id Then
                name = item.Name
                Exit For
            End If
        Next
        Return name
    End Function

    Protected Overridable Function GetVerse() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Convert.ChangeType throws on input it cannot convert, such as "abc", Nothing or an
    ''' out-of-range number for Int64; every exception becomes Nothing, which callers treat as
    ''' invalid.
    ''' </summary>
    Protected Overridable Function ConvertValueToTargetType(value As Object) As Object
        Dim converted As Object = Nothing
        Try
            converted = Convert.ChangeType(value, GetType(TValue))
        Catch ex As Exception
            converted = Nothing
        End Try
        Return converted
    End Function

    Protected Function IsValueOfExpectedType() As Boolean
        ' A Nothing value counts as valid here because Validate checks presence separately; e.g.
        ' "12" passes for Int64, but "1.5" fails.
        Return If(Me.Value IsNot Nothing, ConvertValueToTargetType(Me.Value) IsNot Nothing, True)
    End Function

    Protected Function ValueTypeMatchesEffectiveType() As Boolean
        ' Lets a subclass load only when TValue equals the filter's effective data type.
        Return EffectiveDataType.Equals(GetType(TValue))
    End Function

    Protected Overridable Function GetValue() As Object
        Return ConvertValueToTargetType(Me.Value)
    End Function

    ''' <summary>
    ''' The transformer runs on the converted TValue only when conversion succeeded.
    ''' </summary>
    Protected Overridable Function GetValue(Of TTransformType)(transformer As Func(Of TValue, TTransformType)) As Object
        Dim converted As Object = ConvertValueToTargetType(Me.Value)
        If converted IsNot Nothing AndAlso transformer IsNot Nothing Then
            converted = transformer.Invoke(converted)
        End If
        Return converted
    End Function

    ''' <summary>
    ''' Stores the string form of the TValue conversion; e.g. Int32 42 becomes "42", while
    ''' unconvertible input clears Value.
    ''' </summary>
    Protected Sub SetValue(input As Object)
        Dim converted As Object = ConvertValueToTargetType(input)
        If converted Is Nothing Then
            Me.Value = Nothing
        Else
            Me.Value = CStr(converted)
        End If
    End Sub

    ''' <summary>
    ''' Like SetValue, but applies the optional transformer to the converted value before storing
    ''' its string form.
    ''' </summary>
    Protected Sub SetValue(Of TTransformType)(input As Object, Optional transformer As Func(Of TValue, TTransformType) = Nothing)
        Dim converted As Object = ConvertValueToTargetType(input)
        If converted IsNot Nothing AndAlso transformer IsNot Nothing Then
            converted = transformer.Invoke(converted)
        End If
        If converted Is Nothing Then
            Me.Value = Nothing
        Else
            Me.Value = CStr(converted)
        End If
    End Sub

    Private Function EnsureValidOperatorId(id As Integer) As Integer
        Dim result As Integer = id
        Dim ids As IList(Of Integer) = (From item In Me.FilterInfo.Operators Select opId = item.Id).ToList()
        If ids.Count > 0 AndAlso Not ids.Contains(id) Then
            result = ids.First()
        End If
        Return result
    End Function

    Private Function GetAutoValueName(id As String) As String
        Dim name As String = Nothing
        For Each item As AutoValueDTO In Me.FilterInfo.AutoValues
            If item.Id = id Then
                name = item.Name
                Exit For
            End If
        Next
        Return name
    End Function

    Private Function GetAutoValueList() As List(Of AutoValueDTO)
        Dim result As List(Of AutoValueDTO) = Me.FilterInfo.AutoValues.ToList()
        ' Prepends a "Select..." entry to a copy, so FilterInfo.AutoValues itself is left
        ' unchanged.
        result.Insert(0, New AutoValueDTO() With {.Id = "", .Name = "Select..."})
        Return result
    End Function

    Private Function GetScalarFunctions() As List(Of FunctionDTO)
        Dim result As List(Of FunctionDTO) = Me.FilterInfo.ScalarFunctions.ToList()
        ' The "Current Value" entry stands for applying no scalar function.
        result.Insert(0, New FunctionDTO() With {.Id = "", .Name = "Current Value"})
        Return result
    End Function

    Private Function GetScalarFunctionName(id As String) As String
        ' A Nothing id, or an id with no match, yields "Current Value", the same name as the
        ' placeholder entry.
        Dim name As String = "Current Value"
        If id IsNot Nothing Then
            For Each item As FunctionDTO In Me.FilterInfo.ScalarFunctions
                If item.Id = id Then
                    name = item.Name
                    Exit For
                End If
            Next
        End If
        Return name
    End Function

    Private Sub LoadAutoValues()

        ' Auto-value fields load only when the info offers some; otherwise UseAutoValue keeps its
        ' default of False.
        Me.SupportsAutoValues = Me.FilterInfo.AutoValues.Count > 0
        If Me.SupportsAutoValues = True Then
            Me.AutoValues = Me.FilterInfo.AutoValues
            Me.UseAutoValue = Me.Target.UseAutoValue
            Me.AutoValueId = Me.Target.AutoValueId
            Me.AutoValues = GetAutoValueList()
        End If
    End Sub

    Private Sub SaveAutoValues()
        Me.Target.UseAutoValue = Me.UseAutoValue
        ' When no auto-value is used, its id and name are cleared so the target keeps no stale
        ' choice.
        If Me.UseAutoValue = True Then
            Me.Target.AutoValueId = Me.AutoValueId
            ' An id with no match in FilterInfo.AutoValues saves a Nothing name.
            Me.Target.AutoValueName = GetAutoValueName(Me.AutoValueId)
        Else
            Me.Target.AutoValueId = Nothing
            Me.Target.AutoValueName = Nothing
        End If
    End Sub

    Private Sub SetDialogHeight()
        ' List filters get the tallest dialog, and scalar or auto-value controls get a medium one;
        ' otherwise Output's height is left as it is.
        If Me.FilterInfo.IsList Then
            Me.Output.DialogHeight = "300px"
        ElseIf Me.SupportsScalars OrElse Me.SupportsAutoValues Then
            Me.Output.DialogHeight = "220px"
        End If
    End Sub

    Private Sub LoadScalars()
        Me.SupportsScalars = Me.FilterInfo.ScalarFunctions.Count > 0
        If Me.SupportsScalars = True Then
            Me.ScalarFunctionId = Me.Target.ScalarFunctionId
            Me.ScalarFunctions = GetScalarFunctions()
            Me.ScalarFunctionName = GetScalarFunctionName(Me.Target.ScalarFunctionId)
        End If
    End Sub

    Private Sub SaveScalars()
        ' An empty or Nothing id, which the "Current Value" entry has, clears both target fields.
        If String.IsNullOrEmpty(Me.ScalarFunctionId) = False Then
            Me.Target.ScalarFunctionId = Me.ScalarFunctionId
            Me.Target.ScalarFunctionName = GetScalarFunctionName(Me.ScalarFunctionId)
        Else
            Me.Target.ScalarFunctionId = Nothing
            Me.Target.ScalarFunctionName = Nothing
        End If
    End Sub
End Class

''' <summary>
''' Associates this feature with the editor script named by FilterSimpleEditor.
''' </summary>
<FilterSimpleEditor()>
Public Class FilterInt64ValueFeature
    Inherits FilterValueFeature(Of Int64)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' Formatted with "n" for display in the warning, so the current culture's group separators
    ''' appear.
    ''' </summary>
    Private ReadOnly Property Min As String
        Get
            Return Int64.MinValue.ToString("n")
        End Get
    End Property

    Private ReadOnly Property Max As String
        Get
            Return Int64.MaxValue.ToString("n")
        End Get
    End Property

    Public Overrides Function MeetsLoadConditions() As Boolean
        ' Loads only for non-list filters whose effective data type is Int64.
        Return Me.FilterInfo.IsList = False AndAlso ValueTypeMatchesEffectiveType()
    End Function

    Public Overrides Sub Load()
        MyBase.Load()
        ' Normalizes Target.Value through Int64 conversion; a value that cannot convert leaves
        ' Value as Nothing.
        SetValue(Me.Target.Value)
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()
        ' Stores the Int64, or Nothing when Value does not convert.
        Me.Target.Value = GetValue()
    End Sub

    Public Overrides Sub Validate()
        MyBase.Validate()
        If Not IsValueOfExpectedType() Then
            ' Triggered by text that is not a valid Int64, e.g. "abc" or a number past
            ' Int64.MaxValue, which overflows and is caught.
            Me.Errors.AddWarning("Value", $"Value must be an integer between {Me.Min} and {Me.Max}.", Nothing)
        End If
    End Sub
End Class
