' Defines terms of the rule language. IntegerVariable, LongVariable and StringVariable are typed
' variables. VariableProxy resolves a "var" reference by ID each time it is evaluated. XmlObject
' reads an XML element held by the context and can apply an XPath to it, and IsXML tests whether
' such an element exists. Each variable class decides once, in its constructor, whether its value
' lives in the instance or in the Context under its ID; every later read, write and starting
' assignment goes through that choice. The nested Factory classes register each keyword and build
' the term from a parsed TreeNode.
Imports System.Text
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports System.Xml.XPath

Imports Sydatra.Rules.Internals

Namespace Library

    ''' <summary>
    ''' An Integer term that is also a declared variable. A context variable keeps its value in the
    ''' Context, where other terms and the host can reach it; a local one keeps it in LocalValue on
    ''' this instance.
    ''' </summary>
    Friend NotInheritable Class IntegerVariable
        Inherits IntegerTerm
        Implements IVariable

        Private ReadOnly ID As String
        ''' <summary>
        ''' Bound once in the constructor to either the local or the context accessor pair below, so
        ''' no other member has to test IsContext to read or write.
        ''' </summary>
        Private ReadOnly GetVariable As Func(Of Context, Integer?)
        Private ReadOnly SetVariable As Action(Of Context, Integer?)

        Private LocalValue As Integer?

        Friend ReadOnly Property DataType As DataType Implements IVariable.DataType

        Friend ReadOnly Property IsContext As Boolean Implements IVariable.IsContext

        Friend Sub New(ctx As Context, node As TreeNode, id As String, dataType As DataType, isContext As Boolean)
            MyBase.New(node)
            Me.ID = id
            Me.DataType = dataType
            Me.IsContext = isContext

            ' The delegates must be set before InitValue runs, because InitValue reads and writes
            ' through them.
            If (isContext) Then
                Me.GetVariable = AddressOf Me.GetContextValue
                Me.SetVariable = AddressOf Me.SetContextValue
            Else
                Me.GetVariable = AddressOf Me.GetLocalValue
                Me.SetVariable = AddressOf Me.SetLocalValue
            End If

            ' Because this runs during construction, a new variable already holds its starting
            ' value.
            Me.InitValue(ctx)

        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' The right-hand term is evaluated inside ctx.ArgDepth.Invoke. Its result is stored as
            ' it comes, including Nothing.
            ctx.ArgDepth.Invoke(
                Sub()
                    Me.SetVariable.Invoke(ctx, that.GetInteger(ctx))
                End Sub
            )
        End Sub
        ''' <summary>
        ''' Gives Nothing when either side has no value. The other term is evaluated only once this
        ''' side has a value. Comparing 3 with 7 gives a negative number, and 7 with 7 gives 0.
        ''' </summary>
        Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
            Dim ctxValue As Integer? = Me.GetInteger(ctx)
            If Not ctxValue.HasValue Then Return Nothing

            Dim thatValue As Integer? = ctx.ArgDepth.Invoke(Of Integer?)(
                Function()
                    Return that.GetInteger(ctx)
                End Function)
            If Not thatValue.HasValue Then Return Nothing

            Return ctxValue.Value.CompareTo(thatValue.Value)

        End Function

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Return Me.GetVariable.Invoke(ctx)
        End Function

        ''' <summary>
        ''' Only a context variable drops its entry from ctx.Values; a local variable keeps its
        ''' LocalValue.
        ''' </summary>
        Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
            If (Me.IsContext) Then
                ctx.Values.Remove(Me.ID)
            End If
        End Sub

        ''' <summary>
        ''' The starting value is chosen in this order: the first sub-term of the declaration, then
        ''' a literal value on the node, else the value already readable through GetVariable is
        ''' written back. For a context variable, that last case passes the result of ctx.GetInteger
        ''' for ID into ctx.SetInteger; for a local one, LocalValue is still Nothing.
        ''' </summary>
        Private Sub InitValue(ctx As Context)

            If (Me.Node.SubTerms.Count > 0) Then
                Me.AssignTo(ctx, Me.Node.SubTerms.Item(0))
            ElseIf (Me.Node.HasValue) Then
                Me.SetVariable.Invoke(ctx, Me.Node.GetIntegerValue)
            Else
                Me.SetVariable.Invoke(ctx, Me.GetVariable(ctx))
            End If

        End Sub

        Private Function GetLocalValue(ctx As Context) As Integer?
            Return Me.LocalValue
        End Function

        Private Sub SetLocalValue(ctx As Context, value As Integer?)
            Me.LocalValue = value
        End Sub

        ''' <summary>
        ''' Both context accessors use ID as the key, the same key Undefine removes from ctx.Values.
        ''' </summary>
        Private Function GetContextValue(ctx As Context) As Integer?
            Return ctx.GetInteger(Me.ID)
        End Function

        Private Sub SetContextValue(ctx As Context, val As Integer?)
            ctx.SetInteger(Me.ID, val)
        End Sub

    End Class

    ''' <summary>
    ''' Uses the same storage scheme as IntegerVariable with Long? values, read and written through
    ''' ctx.GetLong and ctx.SetLong when IsContext is set.
    ''' </summary>
    Friend NotInheritable Class LongVariable
        Inherits LongTerm
        Implements IVariable

        Private ReadOnly ID As String
        Private ReadOnly GetVariable As Func(Of Context, Long?)
        Private ReadOnly SetVariable As Action(Of Context, Long?)

        Private LocalValue As Long?

        Friend ReadOnly Property DataType As DataType Implements IVariable.DataType

        Friend ReadOnly Property IsContext As Boolean Implements IVariable.IsContext

        Friend Sub New(ctx As Context, node As TreeNode, id As String, dataType As DataType, isContext As Boolean)
            MyBase.New(node)
            Me.ID = id
            Me.DataType = dataType
            Me.IsContext = isContext

            If (isContext) Then
                Me.GetVariable = AddressOf Me.GetContextValue
                Me.SetVariable = AddressOf Me.SetContextValue
            Else
                Me.GetVariable = AddressOf Me.GetLocalValue
                Me.SetVariable = AddressOf Me.SetLocalValue
            End If

            Me.InitValue(ctx)

        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ctx.ArgDepth.Invoke(
                Sub()
                    Me.SetVariable.Invoke(ctx, that.GetLong(ctx))
                End Sub
            )
        End Sub

        ''' <summary>
        ''' Compares the Long values, so 5000000000 against 1 gives a positive result; Nothing on
        ''' either side gives Nothing.
        ''' </summary>
        Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
            Dim ctxValue As Long? = Me.GetLong(ctx)
            If Not ctxValue.HasValue Then Return Nothing

            Dim thatValue As Long? = ctx.ArgDepth.Invoke(Of Long?)(
                Function()
                    Return that.GetLong(ctx)
                End Function)
            If Not thatValue.HasValue Then Return Nothing

            Return ctxValue.Value.CompareTo(thatValue.Value)

        End Function

        Protected Overrides Function GetLongValue(ctx As Context) As Long?
            Return Me.GetVariable.Invoke(ctx)
        End Function

        ''' <summary>
        ''' Like the Integer version, this removes the context entry only and leaves a local value
        ''' in place.
        ''' </summary>
        Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
            If (Me.IsContext) Then
                ctx.Values.Remove(Me.ID)
            End If
        End Sub

        ''' <summary>
        ''' Follows the same order as IntegerVariable.InitValue, taking a literal through
        ''' GetLongValue.
        ''' </summary>
        Private Sub InitValue(ctx As Context)

            If (Me.Node.SubTerms.Count > 0) Then
                Me.AssignTo(ctx, Me.Node.SubTerms.Item(0))
            ElseIf (Me.Node.HasValue) Then
                Me.SetVariable.Invoke(ctx, Me.Node.GetLongValue)
            Else
                Me.SetVariable.Invoke(ctx, Me.GetVariable(ctx))
            End If

        End Sub

        Private Function GetLocalValue(ctx As Context) As Long?
            Return Me.LocalValue
        End Function

        Private Sub SetLocalValue(ctx As Context, value As Long?)
            Me.LocalValue = value
        End Sub

        Private Function GetContextValue(ctx As Context) As Long?
            Return ctx.GetLong(Me.ID)
        End Function

        Private Sub SetContextValue(ctx As Context, val As Long?)
            ctx.SetLong(Me.ID, val)
        End Sub

    End Class

    ''' <summary>
    ''' Uses the same storage scheme with String values, where Nothing means no value.
    ''' </summary>
    Friend NotInheritable Class StringVariable
        Inherits StringTerm
        Implements IVariable

        Private ReadOnly ID As String
        Private ReadOnly GetVariable As Func(Of Context, String)
        Private ReadOnly SetVariable As Action(Of Context, String)

        Private LocalValue As String

        Friend ReadOnly Property DataType As DataType Implements IVariable.DataType

        Friend ReadOnly Property IsContext As Boolean Implements IVariable.IsContext

        Friend Sub New(ctx As Context, node As TreeNode, id As String, dataType As DataType, isContext As Boolean)
            MyBase.New(node)
            Me.ID = id
            Me.DataType = dataType
            Me.IsContext = isContext

            If (isContext) Then
                Me.GetVariable = AddressOf Me.GetContextValue
                Me.SetVariable = AddressOf Me.SetContextValue
            Else
                Me.GetVariable = AddressOf Me.GetLocalValue
                Me.SetVariable = AddressOf Me.SetLocalValue
            End If

            Me.InitValue(ctx)

        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ctx.ArgDepth.Invoke(
                Sub()
                    Me.SetVariable.Invoke(ctx, that.GetString(ctx))
                End Sub
            )
        End Sub

        ''' <summary>
        ''' Gives Nothing if either side is Nothing. With ignoreCase, "Abc" and "ABC" compare as 0,
        ''' and other pairs are ordered ordinally ignoring case. Without it, an ordinal
        ''' String.Equals decides 0, and an unequal pair is ordered by String.Compare using the
        ''' current culture.
        ''' </summary>
        Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
            Dim ctxValue As String = Me.GetString(ctx)
            If (ctxValue Is Nothing) Then Return Nothing

            Dim thatValue As String = ctx.ArgDepth.Invoke(Of String)(
                Function()
                    Return that.GetString(ctx)
                End Function)
            If (thatValue Is Nothing) Then Return Nothing

            If (ignoreCase) Then
                If (String.Equals(ctxValue, thatValue, StringComparison.OrdinalIgnoreCase)) Then
                    Return 0

                Else
                    Return String.Compare(ctxValue, thatValue, StringComparison.OrdinalIgnoreCase)

                End If

            Else
                If (String.Equals(ctxValue, thatValue)) Then
                    Return 0

                Else
                    Return String.Compare(ctxValue, thatValue)

                End If

            End If

        End Function

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Return Me.GetVariable.Invoke(ctx)
        End Function

        Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
            If (Me.IsContext) Then
                ctx.Values.Remove(Me.ID)
            End If
        End Sub

        ''' <summary>
        ''' Follows the same order as the numeric variables, taking a literal through
        ''' GetStringValue.
        ''' </summary>
        Private Sub InitValue(ctx As Context)

            If (Me.Node.SubTerms.Count > 0) Then
                Me.AssignTo(ctx, Me.Node.SubTerms.Item(0))
            ElseIf (Me.Node.HasValue) Then
                Me.SetVariable.Invoke(ctx, Me.Node.GetStringValue)
            Else
                Me.SetVariable.Invoke(ctx, Me.GetVariable(ctx))
            End If

        End Sub

        Private Function GetLocalValue(ctx As Context) As String
            Return Me.LocalValue
        End Function

        Private Sub SetLocalValue(ctx As Context, value As String)
            Me.LocalValue = value
        End Sub

        Private Function GetContextValue(ctx As Context) As String
            Return ctx.GetString(Me.ID, Nothing)
        End Function

        Private Sub SetContextValue(ctx As Context, val As String)
            ctx.SetString(Me.ID, val)
        End Sub

    End Class

    ''' <summary>
    ''' Binds late: the ID is read from the node once, but the target variable is fetched from
    ''' ctx.Variables on every evaluation.
    ''' </summary>
    Friend NotInheritable Class VariableProxy
        Inherits TermProxy

        Private ReadOnly ID As String

        ''' <summary>
        ''' The constructor is private, so instances come only from the nested Factory.
        ''' </summary>
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function GetTarget(ctx As Context) As Term
            Return ctx.Variables.GetVariable(Me.Node, Me.ID)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            ''' <summary>
            ''' Registers the keyword "var".
            ''' </summary>
            Friend Sub New()
                MyBase.New("var", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New VariableProxy(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class XmlObject
        Inherits StringTerm

        ''' <summary>
        ''' This encoding writes no byte order mark, so the text Format decodes does not begin with
        ''' a BOM character; invalid bytes are replaced rather than thrown on.
        ''' </summary>
        Private Shared ReadOnly UTF8 As New UTF8Encoding(False, False)

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Path As String
        Private ReadOnly PathTerm As Term
        Private ReadOnly Formatted As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' When an "id" sub-term is present it is evaluated on each call; only when it is
            ' absent is a fixed ID read from the node. "path" works the same way, and if neither
            ' form is present, Path stays Nothing.
            Me.IDTerm = node.GetTerm("id", False)
            If (Me.IDTerm Is Nothing) Then Me.ID = node.GetID

            Me.PathTerm = node.GetTerm("path", False)
            If (Me.PathTerm Is Nothing) AndAlso node.HasPath Then Me.Path = node.GetPath

            ' Output is indented unless the "format" flag on the node is false.
            Me.Formatted = node.GetBoolean("format", True)

        End Sub

        ''' <summary>
        ''' A RuleException passes through unchanged. Any other failure, such as an XPath expression
        ''' that cannot be parsed, is wrapped in a RuleException carrying this node and keyword.
        ''' </summary>
        Protected Overrides Function GetStringValue(ctx As Context) As String
            Try
                Dim obj As Object = Me.GetObject(ctx, True)
                Return obj?.ToString

            Catch ex As RuleException
                Throw

            Catch ex As Exception
                Throw New RuleException(Me.Node, ex, My.Resources.ERR_FAILED_TO_EVAL_TERM, Me.Keyword)

            End Try
        End Function

        ''' <summary>
        ''' Gives Nothing when no element is found. When formattable is False, element results come
        ''' back as an XElement instead of text.
        ''' </summary>
        Private Function GetObject(ctx As Context, formattable As Boolean) As Object
            Dim xml As XElement = ctx.XElements.GetElement(Me.Node, Me.ID, Me.IDTerm)
            If (xml Is Nothing) Then Return Nothing

            Dim xPath As String = Me.GetPath(ctx)
            ' A blank or whitespace-only path means the whole element.
            If (String.IsNullOrWhiteSpace(xPath)) Then
                If (Not formattable) Then Return xml

                If (Me.Formatted) Then
                    Return XmlObject.Format(xml)

                Else
                    Return xml.ToString(SaveOptions.DisableFormatting)

                End If

            Else
                ' XPathEvaluate returns a Boolean, a Double, a String or a sequence of nodes.
                ' String also implements IEnumerable, so it is kept out of the node-sequence
                ' branch.
                Dim value As Object = xml.XPathEvaluate(xPath)
                If (TypeOf value Is IEnumerable) AndAlso (Not TypeOf value Is String) Then
                    ' Only the first XObject of the sequence is used; an empty sequence gives
                    ' Nothing.
                    Dim match As XObject = TryCast(value, IEnumerable).OfType(Of XObject).FirstOrDefault
                    If (match Is Nothing) Then Return Nothing

                    If (TypeOf match Is XElement) Then
                        Dim result As XElement = CType(match, XElement)
                        If (Not formattable) Then Return result

                        If (Me.Formatted) Then
                            Return XmlObject.Format(result)

                        Else
                            Return result.ToString(SaveOptions.DisableFormatting)

                        End If

                    ElseIf (TypeOf match Is XAttribute) Then
                        Return CType(match, XAttribute).Value

                    ElseIf (TypeOf match Is XText) Then
                        Return CType(match, XText).Value

                    End If

                End If

                ' Scalar results pass through unchanged. For example, "count(item)" on an element
                ' with three item children yields the Double 3, which GetStringValue turns into
                ' "3".
                Return value

            End If

        End Function

        ''' <summary>
        ''' A path term is evaluated on every call, so its value can differ from one run to the
        ''' next.
        ''' </summary>
        Private Function GetPath(ctx As Context) As String
            If (Me.PathTerm Is Nothing) Then
                Return Me.Path

            Else
                Return Me.PathTerm.GetString(ctx)

            End If

        End Function

        Private Shared Function Format(element As XElement) As String
            ' Indents with tabs and omits the XML declaration, so the text starts at the element
            ' itself; duplicate namespace declarations are dropped.
            Dim settings As New Xml.XmlWriterSettings With {
                .Indent = True,
                .IndentChars = vbTab,
                .NamespaceHandling = Xml.NamespaceHandling.OmitDuplicates,
                .OmitXmlDeclaration = True
            }

            ' The inner Using blocks close the XmlWriter and then the StreamWriter first, which
            ' flushes all text into ms before ToArray runs. MemoryStream.ToArray still works after
            ' the stream has been closed.
            Using ms As New IO.MemoryStream
                Using sw As New IO.StreamWriter(ms, XmlObject.UTF8)
                    Using xw As Xml.XmlWriter = Xml.XmlWriter.Create(sw, settings)
                        element.Save(xw)
                    End Using
                End Using
                Return XmlObject.UTF8.GetString(ms.ToArray)
            End Using
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Registers the keyword "xml" with the alias "xml-object". The "id" and "path"
                ' string terms registered here are the sub-terms the constructor reads.
                MyBase.New("xml", New String() {"xml-object"}, 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New XmlObject(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Yields whether ctx.XElements has something defined under the fixed ID; no XML content is
    ''' read.
    ''' </summary>
    Friend NotInheritable Class IsXML
        Inherits BooleanTerm

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Return ctx.XElements.IsDefined(Me.Node, Me.ID)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-xml", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsXML(node)
            End Function

        End Class

    End Class

End Namespace
