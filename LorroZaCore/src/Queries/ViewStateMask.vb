' Builds a view-state id from the user, entity, folder and view IDs and an editor flag, always in
' that order.
Imports System.Text
Imports Sydatra.Core.Internals
Imports Sydatra.Data

Namespace Queries

Public NotInheritable Class ViewStateMask
    Implements IViewStateIdProvider

    Public Property UserID As Integer?
    Public Property EntityID As Integer?
    Public Property FolderID As Integer?
    Public Property ViewID As Integer?
    Friend Property IsEditor As Boolean Implements IViewStateIdProvider.IsEditor

    ''' <summary>
    ''' For example, UserID 5 with the rest unset and no editor gives "5.%.%.%.*".
    ''' </summary>
    Public Function GetId() As String Implements IViewStateIdProvider.GetId
        Dim buf As New StringBuilder()
        Append(buf, UserID)
        Append(buf, EntityID)
        Append(buf, FolderID)
        Append(buf, ViewID)
        buf.Append(If(IsEditor, "editor", "*"))
        Return buf.ToString()
    End Function

    ''' <summary>
    ''' A missing value becomes "%", so a set field and an unset field stay apart. Every field ends
    ''' with a dot.
    ''' </summary>
    Private Shared Sub Append(buf As StringBuilder, val As Integer?)
        If val.HasValue Then
            buf.Append(val.Value)
        Else
            buf.Append("%")
        End If
        buf.Append(".")
    End Sub

End Class

End Namespace
