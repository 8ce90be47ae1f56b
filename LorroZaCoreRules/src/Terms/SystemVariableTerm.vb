' Exposes a named system variable to rules as a boolean, date, decimal or string term, chosen by
' the variable's own type. As a proxy, it loads the variable on each evaluation and builds a typed
' wrapper that reads its value using the old-value flag captured when the term was built. The name
' comes from a sub-term, from a name attribute checked at build time or, failing both, from the
' context value "RuleEvent.Context.SystemVariableName".
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class SystemVariableTerm
        Inherits TermProxy

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' A sub-term takes priority over a name attribute; with neither, Name and NameTerm
            ' both stay Nothing and the name is taken from the context at evaluation.
            If node.SubTerms.Count > 0 Then
                NameTerm = node.SubTerms(0)
            ElseIf node.HasName Then
                Name = node.GetName

                ' A fixed name is checked here so that a misspelled variable fails when the rule
                ' is built rather than on its first run; the variable is still loaded again on
                ' each evaluation.
                If Not Variables.SystemVariable.Exists(Name) Then
                    Throw New RuleException(node, "System variable not found: {0}", Name)
                End If
            End If

            ' Captured once from the node and handed to whichever wrapper GetTarget builds.
            OldValue = node.UseOldValue
        End Sub


        ''' <summary>
        ''' A new wrapper is built on every call from a freshly loaded variable, so the term type
        ''' always matches the variable's current type.
        ''' </summary>
        Protected Overrides Function GetTarget(ctx As Context) As Term
            Dim var = GetVariable(ctx)

            Select Case var.Type
                Case Services.Variables.VariableType.Boolean
                    Return New BooleanVariable(Node, var, OldValue)

                Case Services.Variables.VariableType.DateTime
                    Return New DateVariable(Node, var, OldValue)

                Case Services.Variables.VariableType.Decimal
                    Return New DecimalVariable(Node, var, OldValue)

                Case Services.Variables.VariableType.String
                    Return New StringVariable(Node, var, OldValue)

                ' Any other variable type fails the rule, with that type named in the message.
                Case Else
                    Throw New RuleException(Node, "System variable type not supported: {0}", var.Type)

            End Select
        End Function

        Private Function GetVariable(ctx As Context) As Variables.SystemVariable
            Dim name = GetVariableName(ctx)
            ' Loading happens on every evaluation, so a variable removed after the rule was built
            ' surfaces here as a rule error.
            Dim var = Variables.SystemVariable.Load(name)

            If var Is Nothing Then
                Throw New RuleException(Node, "System variable not found: {0}", name)
            End If

            Return var
        End Function

        Private Function GetVariableName(ctx As Context) As String
            Dim name As String = Nothing

            ' Priority is sub-term, then fixed name, then the context value; an empty result from
            ' the sub-term or from the context fails the rule instead of falling through to the
            ' next source.
            If NameTerm Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Me.Name) Then
                    name = Me.Name
                Else
                    name = ctx.GetString("RuleEvent.Context.SystemVariableName")

                    If String.IsNullOrWhiteSpace(name) Then
                        Throw New RuleException(Node, "Name attribute is required.")
                    End If
                End If
            Else
                name = NameTerm.GetString(ctx)

                If String.IsNullOrWhiteSpace(name) Then
                    Throw New RuleException(NameTerm.Node, "Name term must have a value.")
                End If
            End If

            Return name
        End Function


        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term

        Private ReadOnly OldValue As Boolean


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(
                "sys-var",
                minSubTerms:=0, maxSubTerms:=1
            )

                MyBase.RegisterStringTerm("name")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SystemVariableTerm(node)
            End Function
        End Class


        ''' <summary>
        ''' This wrapper and the three below ignore the ctx passed to them and read straight from
        ''' the variable loaded by GetTarget.
        ''' </summary>
        Private NotInheritable Class BooleanVariable
            Inherits BooleanTerm

            Friend Sub New(
                node As TreeNode,
                target As Variables.SystemVariable,
                oldValue As Boolean
            )

                MyBase.New(node)

                Me.Target = target
                Me.OldValue = oldValue
            End Sub

            Public Overrides Function GetBoolean(ctx As Context) As Boolean?
                Return Target.GetBooleanValue(OldValue)
            End Function

            Private ReadOnly OldValue As Boolean
            Private ReadOnly Target As Variables.SystemVariable
        End Class

        Private NotInheritable Class DateVariable
            Inherits DateTerm

            Friend Sub New(
                node As TreeNode,
                target As Variables.SystemVariable,
                oldValue As Boolean
            )

                MyBase.New(node)

                Me.Target = target
                Me.OldValue = oldValue
            End Sub

            Public Overrides Function GetDate(ctx As Context) As Date?
                Return Target.GetDateValue(OldValue)
            End Function

            Private ReadOnly OldValue As Boolean
            Private ReadOnly Target As Variables.SystemVariable
        End Class

        Private NotInheritable Class DecimalVariable
            Inherits DecimalTerm

            Friend Sub New(
                node As TreeNode,
                target As Variables.SystemVariable,
                oldValue As Boolean
            )

                MyBase.New(node)

                Me.Target = target
                Me.OldValue = oldValue
            End Sub

            Public Overrides Function GetDecimal(ctx As Context) As Decimal?
                Return Target.GetDecimalValue(OldValue)
            End Function

            Private ReadOnly OldValue As Boolean
            Private ReadOnly Target As Variables.SystemVariable
        End Class

        Private NotInheritable Class StringVariable
            Inherits StringTerm

            Friend Sub New(
                node As TreeNode,
                target As Variables.SystemVariable,
                oldValue As Boolean
            )

                MyBase.New(node)

                Me.Target = target
                Me.OldValue = oldValue
            End Sub

            Public Overrides Function GetString(ctx As Context) As String
                Dim value = Target.GetStringValue(OldValue)
                ' Empty or whitespace-only values read back as Nothing, so rules treat a blank
                ' string variable the same way as an unset one.
                If String.IsNullOrWhiteSpace(value) Then Return Nothing

                Return value
            End Function

            Private ReadOnly OldValue As Boolean
            Private ReadOnly Target As Variables.SystemVariable
        End Class
    End Class
End Namespace
