Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module AssemblyVersionExtensions

        ''' <summary>
        ''' The assembly's own version (its base version), whatever its file version says.
        ''' </summary>
        <Extension>
        Public Function GetBaseVersion(asm As Assembly) As Version
            Return asm.GetName().Version
        End Function

    End Module

End Namespace
