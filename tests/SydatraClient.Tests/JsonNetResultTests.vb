Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports Newtonsoft.Json.Linq
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization

Public Class JsonNetResultTests

    ''' <summary>
    ''' Captures only the content type and the written body. HttpResponseBase's other members throw
    ''' NotImplementedException, so the result under test must not use them.
    ''' </summary>
    Private Class FakeResponse
        Inherits HttpResponseBase
        Public ReadOnly Body As New StringWriter
        Public Overrides Property ContentType As String
        Public Overrides Property ContentEncoding As Text.Encoding
        Public Overrides Sub Write(s As String)
            Body.Write(s)
        End Sub
    End Class

    Private Class FakeContext
        Inherits HttpContextBase
        Public ReadOnly FakeResponse As New FakeResponse
        Public Overrides ReadOnly Property Response As HttpResponseBase
            Get
                Return FakeResponse
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A TaskStart that registers alert code 1 as "ConflictDialog", so the test can check how
    ''' alerts are written.
    ''' </summary>
    Private Class ReportTaskStart
        Inherits TaskStart
        Public Sub New(taskId As Guid)
            MyBase.New(taskId)
        End Sub
        Protected Overrides Sub RegisterAlerts()
            Alerts().Add(1, "ConflictDialog")
        End Sub
    End Class

    ''' <summary>
    ''' Runs the result against the fake context and returns the response it wrote.
    ''' </summary>
    Private Shared Function Execute(result As ActionResult) As FakeResponse
        Dim context As New FakeContext
        result.ExecuteResult(New ControllerContext With {.HttpContext = context})
        Return context.FakeResponse
    End Function

    <Fact>
    Public Sub TaskStartReachesTheBrowserAsJsonWithItsIdAndAlerts()
        Dim id = Guid.NewGuid()
        Dim response = Execute(JsonNetResult.GetResult(New ReportTaskStart(id)))

        Assert.Equal("application/json", response.ContentType)
        Dim json = JObject.Parse(response.Body.ToString())
        Assert.Equal(id, json("TaskID").ToObject(Of Guid)())
        ' Alerts are written as an object keyed by code, so code 1 is read back through the key
        ' "1".
        Assert.Equal("ConflictDialog", json("Alerts")("1").ToString())
    End Sub

    <Fact>
    Public Sub DataOfAnAnonymousTypeKeepsItsNames()
        Dim response = Execute(New JsonNetResult With {.Data = New With {.viewStateId = "Tags", .count = 2}})

        ' The exact text shows that property names are neither re-cased nor reordered.
        Assert.Equal("{""viewStateId"":""Tags"",""count"":2}", response.Body.ToString())
    End Sub

End Class
