' Turns a process, or one of its nodes, into a flat tree node for a client tree. Role tells the
' two kinds apart and Type carries the node class. HasChildren tells the tree whether the node can
' expand. Neither constructor sets Items.
Imports LorroZa.Core
Imports Sydatra.Core

Namespace Processes
Public Class ProcessTreeNode

#Region "Constructors"

    Public Sub New(pro As Process)

        ID = pro.Id
        Name = pro.Name
        Icon = "GEARS.PNG"
        HasChildren = pro.Children.Count > 0
        Role = "Process"
        Type = "Process"
        ProcessId = pro.Id

    End Sub

    Public Sub New(node As ProcessNode)

        ID = node.Id
        Name = node.Name
        Icon = node.Icon
        HasChildren = node.Children.Count > 0
        Role = "ProcessNode"
        Type = node.NodeClass
        ProcessId = node.Process.Id

    End Sub

#End Region

#Region "Properties"

    Public Property ProcessId As Integer

    Public Property ID As Integer

    Public Property Name As String

    Public Property Icon As String

    Public Property Type As String

    Public Property Role As String

    Public Property HasChildren As Boolean

    Public Property Items As List(Of ProcessTreeNode)

#End Region

End Class
End Namespace
