' Edits which auto value a filter target uses. It loads only when the target has UseAutoValue set.
' It sends the available auto values to the client in its initialization data, and on save it
' writes the chosen id and its looked-up name back to the target.
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

<MacroEditor>
Public Class FilterAutoValueFeature
    Inherits FilterValueFeature(Of String)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        Return Target.UseAutoValue
    End Function

    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
        MyBase.SetInitializationData(data)
        data.Add("autoValues", GetAutoValueList())
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()
        Value = Target.AutoValueId
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()
        ' The literal value is cleared on every save, so a literal value and an auto value are
        ' never stored together.
        Target.Value = Nothing
        If Target.UseAutoValue Then
            Target.AutoValueId = Value
            ' GetAutoValueName returns Nothing when the id matches no entry in
            ' FilterInfo.AutoValues; otherwise the first match supplies the name.
            Target.AutoValueName = GetAutoValueName(Value)
        Else
            Target.AutoValueId = Nothing
            Target.AutoValueName = Nothing
        End If
    End Sub

    Private Function GetAutoValueName(id As String) As String
        Dim result As String = Nothing
        For Each autoValue As AutoValueDTO In FilterInfo.AutoValues
            If autoValue.Id = id Then
                result = autoValue.Name
                Exit For
            End If
        Next
        Return result
    End Function

    Private Function GetAutoValueList() As List(Of ListItem)
        Dim result As New List(Of ListItem)
        ' A "Select..." placeholder comes first in the list, followed by one item per auto value
        ' in FilterInfo order.
        result.Add(New ListItem("Select...", ""))
        For Each autoValue As AutoValueDTO In FilterInfo.AutoValues
            result.Add(New ListItem(autoValue.Name, autoValue.Id))
        Next
        Return result
    End Function

End Class
