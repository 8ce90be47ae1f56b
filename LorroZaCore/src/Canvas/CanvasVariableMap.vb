' Keyed list of canvas variables that passes hashing, design loading and saving on to each
' variable in enumeration order. Saving also checks that variable names are unique.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Canvas

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Variable")>
    Public NotInheritable Class CanvasVariableMap
        Inherits Sydatra.Core.Collections.ListMap(Of Guid, CanvasVariable)

        ''' <summary>
        ''' Variables are fed to the shared hash one after another, so the resulting digest depends
        ''' on their enumeration order.
        ''' </summary>
        Friend Sub HashDesign(ihash As Sydatra.Core.Security.IncrementalHash)
            For Each v In Me
                v.HashDesign(ihash)
            Next
        End Sub

        Friend Sub HashDynamic(ihash As Sydatra.Core.Security.IncrementalHash)
            For Each v In Me
                v.HashDynamic(ihash)
            Next
        End Sub

        Friend Sub LoadDesign()
            For Each v In Me
                v.LoadDesign()
            Next
        End Sub

        ''' <summary>
        ''' Names are compared case-insensitively, so "Total" followed by "total" reports one
        ''' duplicate error. Every repeat adds its own error, and the duplicate variable is still
        ''' saved.
        ''' </summary>
        Public Sub SaveDesign(rsp As Services.Canvas.SaveResponse)
            Dim ds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each v In Me
                If Not ds.Add(v.Name) Then
                    rsp.AddError("Duplicate variable name: {0}", v.Name)
                End If

                v.SaveDesign(rsp)
            Next
        End Sub

    End Class

End Namespace
