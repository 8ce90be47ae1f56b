' A test aspect and the methods that carry it; the build weaves them with stubs/PostSharp.

''' <summary>
''' Writes each advice it gets, with what the MethodExecutionArgs hold, to Log; with Answer set it turns an
''' exception into that return value.
''' </summary>
<Serializable>
Public Class RecordingAspect
    Inherits OnMethodBoundaryAspect

    Public Shared ReadOnly Log As New List(Of String)

    Private ReadOnly Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    Public Property Answer As Object

    Public Overrides Sub OnEntry(args As MethodExecutionArgs)
        Log.Add($"{Name} entry {args.Method.Name}({String.Join(",", args.Arguments)}) on {If(args.Instance, "-")}")
    End Sub

    Public Overrides Sub OnSuccess(args As MethodExecutionArgs)
        Log.Add($"{Name} success {args.ReturnValue}")
    End Sub

    Public Overrides Sub OnException(args As MethodExecutionArgs)
        Log.Add($"{Name} exception {args.Exception.Message}")
        If Answer IsNot Nothing Then
            args.ReturnValue = Answer
            args.FlowBehavior = FlowBehavior.Return
        End If
    End Sub

    Public Overrides Sub OnExit(args As MethodExecutionArgs)
        Log.Add($"{Name} exit")
    End Sub

End Class

Public Class Calculator

    Public Overrides Function ToString() As String
        Return "calculator"
    End Function

    <RecordingAspect("join")>
    Public Function Join(a As String, b As Integer) As String
        If b < 0 Then Return a
        Return a & b
    End Function

    <RecordingAspect("fail")>
    Public Sub Fail(message As String)
        Throw New InvalidOperationException(message)
    End Sub

    <RecordingAspect("divide", Answer:=-1)>
    Public Shared Function Divide(a As Integer, b As Integer) As Integer
        Return a \ b
    End Function

End Class
