Imports LorroZa.Models.Common

''' <summary>
''' FeaturedObject holds its data as a JSON string. GetData reads it untyped as a dictionary, and
''' GetData(Of T) reads it into a type such as Folder.
''' </summary>
Public Class FeaturedObjectTests

    Public Class Folder
        Public Property Name As String
    End Class

    <Fact>
    Public Sub TheTypedDataIsReadAfterTheUntypedData()
        Dim obj As New FeaturedObject With {.Data = "{""Name"":""Invoices""}"}

        Assert.Equal("Invoices", CType(obj.GetData(), Dictionary(Of String, Object))("Name"))
        ' The typed read comes after the untyped one on the same object, so the first read must
        ' leave the data as the second needs it.
        Assert.Equal("Invoices", obj.GetData(Of Folder)().Name)
    End Sub

End Class
