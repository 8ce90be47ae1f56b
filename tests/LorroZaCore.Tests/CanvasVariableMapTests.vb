Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables
Imports Sydatra.Core.Internals

''' <summary>
''' The variables of a canvas document, as the designer saves them and the document stores them.
''' </summary>
Public Class CanvasVariableMapTests

    Private Shared Function Variable(name As String) As CanvasVariable
        ' Each call gets a fresh Guid, so variables differ by Id even when their names match; the
        ' local value "x" is what survives serialization below.
        Return New CanvasVariable With {.Id = Guid.NewGuid(), .Name = name, .Type = VariableType.String, .Source = VariableSource.Local, .LocalValue = "x"}
    End Function

    <Fact>
    Public Sub SavingReportsEachRepeatedNameAndEachBadOne()
        Dim map As New CanvasVariableMap()
        map.Add(Variable("Total"))
        map.Add(Variable("total"))
        map.Add(Variable("2nd"))
        ' With these four variables, saving is expected to report three errors, one of them the
        ' repeat of Total by total, which differs only in case.
        map.Add(New CanvasVariable With {.Id = Guid.NewGuid(), .Name = "sys", .Source = VariableSource.System})

        Dim rsp As New SaveResponse()
        map.SaveDesign(rsp)

        Assert.True(rsp.HasSaveErrors)
        Assert.Equal(3, rsp.SaveErrors.Count)
        Assert.Contains("Duplicate variable name: total", rsp.SaveErrors)
    End Sub

    <Fact>
    Public Sub StoredVariablesComeBackFoundByTheirIds()
        Dim map As New CanvasVariableMap()
        Dim a = Variable("a")
        Dim b = Variable("b")
        b.Value = 42
        map.Add(a)
        map.Add(b)

        ' The XML round trip keeps the order and LocalValue but not Value, which is why b's 42
        ' comes back null.
        Dim back = ContractSerializer.FromXML(Of CanvasVariableMap)(ContractSerializer.ToXML(map))
        Assert.Equal({"a", "b"}, back.Select(Function(v) v.Name))
        Assert.Equal("x", back.GetValue(b.Id).LocalValue)
        ' The value belongs to one load of the document and is not stored.
        Assert.Null(back.GetValue(b.Id).Value)
        Dim same = Variable("a2")
        same.Id = a.Id
        ' Add refuses a second variable with an existing Id, even under a new name, by throwing
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() back.Add(same))
    End Sub

End Class
