' Adds helpers on Context for running a node's sub-actions, running code inside a temporary scope,
' building text from a node's format and argument terms, and reading or writing typed entries in
' ctx.Values. ExecuteScope pushes a scope onto ctx.ScopeStack and pops it when the function ends,
' so anything run inside sees that scope as innermost. The Get methods turn both a missing key and
' a stored Nothing into an empty result, and otherwise convert the stored object. The Set methods
' store the plain value, or Nothing when the nullable is empty.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Internals

    ''' <summary>
    ''' Provides extension methods for <see cref="Rules.Context" /> instances
    ''' </summary>
    Public Module ContextExtensions

        <Extension>
        Public Function ExecuteBlock(ByVal ctx As Context, ByVal node As TreeNode) As Control
            ' Sub-actions run in order, and the first result other than Continue stops the loop
            ' and is passed up unchanged.
            For Each action As Action In node.SubActions
                Dim c As Control = action.Execute(ctx)
                If c <> Control.Continue Then
                    Return c
                End If
            Next
            ' Reached when every sub-action returned Continue, or when the node has no
            ' sub-actions.
            Return Control.Continue
        End Function

        <Extension>
        Public Function ExecuteScope(ByVal ctx As Context, ByVal isClosed As Boolean, ByVal func As Func(Of Control)) As Control
            ' The scope is pushed before func runs so that its work sees the new scope, and
            ' Finally pops it even when func throws, keeping ScopeStack balanced for the caller.
            ctx.ScopeStack.Push(isClosed)
            Try
                Return func()
            Finally
                ctx.ScopeStack.Pop()
            End Try
        End Function

        <Extension>
        Public Function Format(ByVal ctx As Context, ByVal node As TreeNode, ByVal args As TermCollection) As String
            ' The format comes from a "text" attribute first, then from "format", then from the
            ' node's own value; if none of these exists fmt stays Nothing and the first argument
            ' supplies it below.
            Dim fmt As String = Nothing
            If node.Contains("text") Then
                fmt = node.GetString("text")
            ElseIf node.Contains("format") Then
                fmt = node.GetString("format")
            ElseIf node.HasValue Then
                fmt = node.GetStringValue()
            End If

            ' With no arguments the text is returned as it is, so braces in it are never read as
            ' placeholders; blank or whitespace-only text becomes Nothing.
            If args.Count = 0 Then
                Return If(String.IsNullOrWhiteSpace(fmt), Nothing, fmt)
            End If

            Dim start As Integer = 0
            ' Example: a node with no format and arguments (a, b) uses a's string as the format
            ' and b as {0}; with only argument a, a's string is returned unformatted.
            If fmt Is Nothing Then
                fmt = args(0).GetString(ctx)
                If fmt Is Nothing Then Return Nothing
                If args.Count = 1 Then Return fmt
                start += 1
            End If

            Dim fmtargs As New List(Of Object)
            ' Arguments that evaluate to Nothing are replaced by the node's "null" attribute,
            ' which defaults to an empty string.
            Dim null As String = node.GetString("null", String.Empty)
            For Each arg As Term In args.Skip(start)
                Dim temp As Object = arg.GetValue(ctx)
                If temp Is Nothing Then
                    fmtargs.Add(null)
                Else
                    fmtargs.Add(temp)
                End If
            Next

            ' Format errors, such as a placeholder index past the argument count, are rethrown as
            ' a RuleException tied to this node and carrying the original message.
            Try
                Return String.Format(fmt, fmtargs.ToArray)
            Catch ex As Exception
                Throw New RuleException(node, ex.Message)
            End Try
        End Function

        <Extension>
        Public Function GetBoolean(ByVal ctx As Context, ByVal key As String) As Boolean?
            ' CType converts the stored object using Visual Basic conversion rules and throws
            ' InvalidCastException when it cannot be converted; the other Get methods below follow
            ' the same pattern.
            Dim val As Object = Nothing
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, New Boolean?,
                CType(val, Boolean))
        End Function

        <Extension>
        Public Function GetDate(ByVal ctx As Context, ByVal key As String) As Date?
            Dim val As Object = Nothing
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, New Date?,
                CType(val, Date))
        End Function

        <Extension>
        Public Function GetDecimal(ByVal ctx As Context, ByVal key As String) As Decimal?
            Dim val As Object = Nothing
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, New Decimal?,
                CType(val, Decimal))
        End Function

        <Extension>
        Public Function GetInteger(ByVal ctx As Context, ByVal key As String) As Integer?
            Dim val As Object = Nothing
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, New Integer?,
                CType(val, Integer))
        End Function

        <Extension>
        Public Function GetLong(ByVal ctx As Context, ByVal key As String) As Long?
            Dim val As Object = Nothing
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, New Long?,
                CType(val, Long))
        End Function

        <Extension>
        Public Function GetString(ByVal ctx As Context, ByVal key As String, Optional ByVal def As String = Nothing) As String

            Dim val As Object = Nothing
            ' For strings, def replaces both a missing key and a stored Nothing.
            Return If(Not ctx.Values.TryGetValue(key, val) OrElse val Is Nothing, def,
                CType(val, String))
        End Function

        <Extension>
        Public Sub SetBoolean(ByVal ctx As Context, ByVal key As String, ByVal val As Boolean?)
            ' An empty nullable is passed to SetValue as Nothing, while a present value is stored
            ' unwrapped as its underlying type; the other Set methods follow the same pattern.
            If val.HasValue Then
                ctx.Values.SetValue(key, val.Value)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetDate(ByVal ctx As Context, ByVal key As String, ByVal val As Date?)
            If val.HasValue Then
                ctx.Values.SetValue(key, val.Value)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetDecimal(ByVal ctx As Context, ByVal key As String, ByVal val As Decimal?)
            If val.HasValue Then
                ctx.Values.SetValue(key, val.Value)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetInteger(ByVal ctx As Context, ByVal key As String, ByVal val As Integer?)
            If val.HasValue Then
                ctx.Values.SetValue(key, val.Value)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetLong(ByVal ctx As Context, ByVal key As String, ByVal val As Long?)
            If val.HasValue Then
                ctx.Values.SetValue(key, val.Value)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetString(ByVal ctx As Context, ByVal key As String, ByVal val As String)
            If Not val Is Nothing Then
                ctx.Values.SetValue(key, val)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub

        <Extension>
        Public Sub SetObject(ByVal ctx As Context, ByVal key As String, ByVal val As Object)
            If Not val Is Nothing Then
                ctx.Values.SetValue(key, val)
            Else
                ctx.Values.SetValue(key, Nothing)
            End If
        End Sub
    End Module
End Namespace
