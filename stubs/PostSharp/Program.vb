' Stand-in for PostSharp's weaver, which can't run here (the served PostSharp package gives the aspect types
' only). Run after a part is compiled: mono PostSharp.Weaver.exe <assembly> [<file listing reference paths>].
' It rewrites the assembly in place so that every attribute derived from PostSharp.Aspects.OnMethodBoundaryAspect
' on a method runs around that method (see Weaver.vb).

Public Module Program

    Public Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: PostSharp.Weaver.exe <assembly> [<reference list file>]")
            Return 2
        End If
        Dim refs As String() = If(args.Length > 1 AndAlso File.Exists(args(1)), File.ReadAllLines(args(1)), New String() {})
        Try
            Dim count = Weaver.WeaveAssembly(args(0), refs)
            Console.WriteLine($"PostSharp.Weaver: {count} method(s) woven in {Path.GetFileName(args(0))}")
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine($"{args(0)}: error PSW0001: {ex}")
            Return 1
        End Try
    End Function

End Module
