' Multi-select editor for list filters. Load splits the stored comma-separated value into Value
' and takes the selectable items from FilterInfo. Save joins the selections back into Target.Value
' and builds Verse from the names of the selected items.
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets

<MacroEditor(Script:="PDJS.Shared.Views.FilterListEditor")>
Public Class FilterListValueFeature
    Inherits FilterValueFeature(Of String)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Property ListItems As New List(Of FilterInfoDTO.ListItem)
    Public Property Value As New List(Of String)

    Public Overrides Function MeetsLoadConditions() As Boolean
        ' This is the exact opposite of the scalar editors' condition, so a list filter gets this
        ' editor.
        Return FilterInfo.IsList
    End Function

    Public Overrides Sub Load()
        MyBase.Load()

        Value = GetValue()
        ListItems = FilterInfo.ListItems

        Arbiter.Output.DialogHeight = "400px"
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()

        ' Null operators take no value, so any selections are dropped and an empty string is
        ' stored.
        If IsNullOperator(OperatorId) Then
            Value.Clear()
        End If

        If Value Is Nothing Then
            Target.Value = Value
        Else
            ' For example, {"2","5"} is stored as "2,5", which GetValue splits back into the same
            ' two items.
            Target.Value = String.Join(",", Value)
        End If

        Target.Verse = GetVerse()
    End Sub

    Public Overrides Sub Validate()
        ' An empty selection is accepted only for null operators.
        If Value.Count = 0 AndAlso Not IsNullOperator(OperatorId) Then
            Errors.AddWarning("Value", "Value is required.", Nothing)
        End If
    End Sub

    Protected Overrides Function GetVerse() As String
        Dim verseValues As New List(Of String)

        ' Names follow ListItems order, not selection order. For Value {"3","1"} and items 1=Red,
        ' 3=Blue, the verse is "Red, Blue".
        For Each li In ListItems
            If Value.Contains(li.Value) Then
                verseValues.Add(li.Name)
            End If
        Next

        Return String.Join(", ", verseValues)
    End Function

    Protected Function GetValue() As List(Of String)
        Dim values = New List(Of String)
        Dim theValue As String = ""
        If Target.Value IsNot Nothing Then
            theValue = CStr(Target.Value)
        End If

        ' Split always returns at least one element, so a null or empty stored value is not
        ' split and gives no values. Item values must not contain commas.
        For Each v In If(theValue = "", New String() {}, theValue.Split(","c))
            values.Add(v)
        Next

        Return values
    End Function

End Class
