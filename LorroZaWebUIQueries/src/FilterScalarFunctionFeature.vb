' Lets a filter target pick an optional scalar function. The feature loads only when FilterInfo
' offers at least one function. Load copies the target's id into ScalarFunctionId and builds the
' choice list, and Save writes that id back with a name looked up again from FilterInfo.
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets

<MacroEditor>
Public Class FilterScalarFunctionFeature
    Inherits FilterFeature

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    Public Property ScalarFunctionId As String
    Public Property ScalarFunctionName As String
    Public Property ScalarFunctions As List(Of FunctionDTO) = New List(Of FunctionDTO)

    Public Overrides Function MeetsLoadConditions() As Boolean
        Return (FilterInfo.ScalarFunctions.Count > 0)
    End Function

    Public Overrides Sub Load()
        ScalarFunctionId = Target.ScalarFunctionId
        ScalarFunctions = GetScalarFunctions()
        ScalarFunctionName = GetScalarFunctionName(Target.ScalarFunctionId)
    End Sub

    Public Overrides Sub Save()
        Target.ScalarFunctionId = ScalarFunctionId
        Target.ScalarFunctionName = GetScalarFunctionName(ScalarFunctionId)
    End Sub

    Private Function GetScalarFunctions() As List(Of FunctionDTO)
        Dim result As List(Of FunctionDTO) = FilterInfo.ScalarFunctions.ToList()
        ' ToList makes a new list, so inserting the "Current Value" choice at the front leaves
        ' FilterInfo.ScalarFunctions unchanged.
        result.Insert(0, New FunctionDTO() With {.Id = "", .Name = "Current Value"})
        Return result
    End Function

    Private Function GetScalarFunctionName(id As String) As String
        ' This default is kept for a Nothing id or an id with no match; otherwise the first
        ' matching function's name is used.
        Dim result As String = "Current Value"
        If id IsNot Nothing Then
            For Each function_ As FunctionDTO In FilterInfo.ScalarFunctions
                If function_.Id = id Then
                    result = function_.Name
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

End Class
