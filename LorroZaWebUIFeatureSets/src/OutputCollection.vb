' A dictionary of output values with typed properties for dialog title, height, width and task id,
' each kept under a fixed key. The properties carry JsonIgnore, so Newtonsoft.Json does not write
' them as properties; their data lives only in the dictionary entries.
Imports Newtonsoft.Json

Public Class OutputCollection : Inherits Dictionary(Of String, Object)
    ''' <summary>
    ''' These keys are matched case-sensitively, since the dictionary uses the default string
    ''' comparer.
    ''' </summary>
    Public Structure OutputKeys
        Public Const DialogTitle As String = "dialogTitle"
        Public Const DialogHeight As String = "dialogHeight"
        Public Const DialogWidth As String = "dialogWidth"
        Public Const TaskId As String = "taskId"
    End Structure

    <JsonIgnore()>
    Public Property DialogTitle() As String
        Get
            Return GetValue(Of String)(OutputKeys.DialogTitle)
        End Get
        Set(value As String)
            SetValue(OutputKeys.DialogTitle, value)
        End Set
    End Property

    <JsonIgnore()>
    Public Property DialogHeight() As String
        Get
            Return GetValue(Of String)(OutputKeys.DialogHeight)
        End Get
        Set(value As String)
            SetValue(OutputKeys.DialogHeight, value)
        End Set
    End Property

    <JsonIgnore()>
    Public Property DialogWidth() As String
        Get
            Return GetValue(Of String)(OutputKeys.DialogWidth)
        End Get
        Set(value As String)
            SetValue(OutputKeys.DialogWidth, value)
        End Set
    End Property

    <JsonIgnore()>
    Public Property TaskId() As Guid?
        Get
            Return GetValue(Of Nullable(Of Guid))(OutputKeys.TaskId)
        End Get
        Set(value As Guid?)
            SetValue(OutputKeys.TaskId, value)
        End Set
    End Property

    ''' <summary>
    ''' A missing key or Nothing entry yields the default of T, so TaskId reads Nothing when unset.
    ''' </summary>
    Private Function GetValue(Of T)(key As String) As T
        Dim value As T = Nothing

        If ContainsKey(key) AndAlso Me(key) IsNot Nothing Then
            value = DirectCast(Me(key), T)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Updates an existing key or adds a new one, so setting a property twice never fails on a
    ''' duplicate key.
    ''' </summary>
    Private Sub SetValue(key As String, value As Object)
        If ContainsKey(key) Then
            Item(key) = value
        Else
            Add(key, value)
        End If
    End Sub
End Class
