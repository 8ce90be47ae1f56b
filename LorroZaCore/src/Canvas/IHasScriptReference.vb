' Declares a contract for types reporting an optional Guid through GetScriptID.
Option Strict On
Option Explicit On
Imports System
Namespace Canvas

    Public Interface IHasScriptReference

#Region " Methods "

        Function GetScriptID() As Nullable(Of Guid)

#End Region

    End Interface

End Namespace
