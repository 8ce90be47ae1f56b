' Sets up a macro editor in html mode, with a fixed client script name and a primary value that
' the caller supplies.
Imports System

Public Class AceTextEditor
    Inherits MacroEditor

    Public Sub New(primaryValue As String)
        Me.Mode = "html"
        Me.Script = "PDJS.Shared.Features.Editors.Macro.AceTextEditor"
        Me.PrimaryValue = primaryValue
    End Sub

    Public Property [ReadOnly] As Boolean

    Public Property Mode As String
End Class
