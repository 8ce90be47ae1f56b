Namespace Processes.ProcessNodes
Public Class StageOnExecuteDialog

#Region "Constructors"

    ''' <summary>
    ''' Leaves ProcessId at 0.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(processId As Integer)
        ' Me. is required because the parameter processId hides the property, since Visual Basic
        ' names ignore case.
        Me.ProcessId = processId
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' It is writable, so an instance built without arguments can be given its id later.
    ''' </summary>
    Public Property ProcessId As Integer

#End Region

End Class
End Namespace
