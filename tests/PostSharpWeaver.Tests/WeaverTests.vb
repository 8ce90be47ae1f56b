' Tests of the stand-in for PostSharp's weaver (stubs/PostSharp), through the woven methods of Woven.vb.

Public Class WeaverTests

    Public Sub New()
        RecordingAspect.Log.Clear()
    End Sub

    <Fact>
    Public Sub SuccessRunsEntrySuccessExitInOrder()
        Assert.Equal("x7", New Calculator().Join("x", 7))
        Assert.Equal({"join entry Join(x,7) on calculator", "join success x7", "join exit"}, RecordingAspect.Log)
    End Sub

    <Fact>
    Public Sub ExceptionIsRethrownAfterOnExceptionAndOnExit()
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() Call New Calculator().Fail("bad"))
        Assert.Equal("bad", ex.Message)
        Assert.Contains("Fail", ex.StackTrace)
        Assert.Equal({"fail entry Fail(bad) on calculator", "fail exception bad", "fail exit"}, RecordingAspect.Log)
    End Sub

    <Fact>
    Public Sub FlowBehaviorReturnAnswersTheAspectsReturnValue()
        Assert.Equal(-1, Calculator.Divide(1, 0))
        Assert.Equal(3, Calculator.Divide(7, 2))
        Assert.Equal({"divide entry Divide(1,0) on -", "divide exception Attempted to divide by zero.", "divide exit",
                      "divide entry Divide(7,2) on -", "divide success 3", "divide exit"}, RecordingAspect.Log)
    End Sub

End Class
