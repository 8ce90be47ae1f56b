Imports System.Collections
Imports Sydatra.Client.Environment

''' <summary>
''' The client environment is shared state: these tests run one after another.
''' </summary>
<Collection("ClientEnvironment")>
Public Class ClientEnvironmentTests

    Private Class CountingWorkingDirectoryBinder
        Inherits WorkingDirectoryBinding
        Public Calls As Integer
        Protected Overrides Function Bind() As String
            Calls += 1
            Return "/work/" & Calls
        End Function
    End Class

    Private Class ZeroIsUnsetBinder
        Inherits BoundProperty(Of Integer, ZeroIsUnsetBinder)
        Public Results As New Queue(Of Integer)({0, 0, 7, 9})
        Protected Overrides Function Bind() As Integer
            Return Results.Dequeue()
        End Function
        Protected Overrides Function ShouldAttemptBind(value As Integer) As Boolean
            Return value = 0
        End Function
    End Class

    Private Class VirtualDirectoryBinder
        Inherits VirtualDirectoryBinding
        Public Directory As String
        Protected Overrides Function Bind() As String
            Return Directory
        End Function
    End Class

    Private Class PrincipalBinder
        Inherits PrincipalNameBinding
        Public Calls As Integer
        Protected Overrides Function Bind() As String
            Calls += 1
            Return "user" & Calls
        End Function
    End Class

    Private _items As IDictionary = New Hashtable

    Private Function Init(ParamArray globals As BoundProperty()) As BindingPackage
        Dim package As New BindingPackage
        For Each binding In globals
            package.Globals.AddBinding(binding)
        Next
        ClientEnvironment.Initialize(Function() _items, package)
        Return package
    End Function

    <Fact>
    Public Sub AGlobalValueIsBoundOnceUntilRefresh()
        Dim binder As New CountingWorkingDirectoryBinder
        Init(binder)

        Assert.Equal("/work/1", ClientEnvironment.WorkingDirectory)
        Assert.Equal("/work/1", ClientEnvironment.WorkingDirectory)
        ClientEnvironment.Refresh()
        Assert.Equal("/work/2", ClientEnvironment.WorkingDirectory)
    End Sub

    <Fact>
    Public Sub ShouldAttemptBindRebindsUntilTheValueCounts()
        Init(New ZeroIsUnsetBinder)
        Dim binding = GlobalBindings.GetBinding(Of Integer, ZeroIsUnsetBinder)()

        Assert.Equal(0, binding.Value)
        Assert.Equal(0, binding.Value)
        Assert.Equal(7, binding.Value)
        Assert.Equal(7, binding.Value)
    End Sub

    <Fact>
    Public Sub AContextValueIsHeldPerRequest()
        Dim package = Init()
        Dim binder As New PrincipalBinder
        package.Context.AddBinding(binder)

        Assert.Equal("user1", ClientEnvironment.PrincipalName)
        Assert.Equal("user1", ClientEnvironment.PrincipalName)
        _items = New Hashtable
        Assert.Equal("user2", ClientEnvironment.PrincipalName)
    End Sub

    <Fact>
    Public Sub AValueWithoutBinderThrows()
        Init()

        Assert.Throws(Of InvalidOperationException)(Function() ClientEnvironment.WorkingDirectory)
        Assert.False(ClientEnvironment.IsWorkingDirectoryReady())
    End Sub

    <Fact>
    Public Sub ResolveUrlRootsAppPathsAtTheVirtualDirectory()
        Dim binder As New VirtualDirectoryBinder With {.Directory = "Prospects"}
        Init(binder)
        Assert.Equal("/Prospects/Hub/Home", ClientEnvironment.ResolveUrl("~/Hub/Home"))
        Assert.Equal("http://x/y", ClientEnvironment.ResolveUrl("http://x/y"))

        binder.Directory = ""
        ClientEnvironment.Refresh()
        Assert.Equal("/Hub/Home", ClientEnvironment.ResolveUrl("~/Hub/Home"))
    End Sub

End Class
