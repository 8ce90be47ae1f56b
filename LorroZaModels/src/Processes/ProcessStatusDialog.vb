' Holds the status model for a dialog: an empty model when no id is given, otherwise one loaded
' for that status id.
Namespace Processes
Public Class ProcessStatusDialog
    Public Sub New()
        Data = New ProcessStatusModel()
    End Sub

    Public Sub New(statusId As Integer?)
        Data = New ProcessStatusModel()
        If statusId.HasValue Then
            Data = New ProcessStatusModel(statusId.Value)
        End If
    End Sub

    Public Property Data As ProcessStatusModel
End Class
End Namespace
