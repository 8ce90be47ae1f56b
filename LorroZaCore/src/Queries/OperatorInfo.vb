Imports Sydatra.Core.Collections
Imports Sydatra.Core.Extensions
Imports LorroZa.Core.Security

Namespace Queries

    ''' <summary>
    ''' Specifies information about a Filter Operator.
    ''' </summary>
    Public NotInheritable Class OperatorInfo
        ''' <summary>
        ''' Keyed by Id; it is filled only through InitOperators.
        ''' </summary>
        Private Shared ReadOnly Items As New ListMap(Of FilterOperator, OperatorInfo)(Function(v) v.Id)

        Friend Sub New(e As XElement)
            Me.Id = e.@id.ToEnum(Of FilterOperator)(True)
            ' Falls back to the id attribute when no name is given.
            Me.Name = If(e.@name, e.@id)
            Me.SQL = e.@sql

            ' Escape and format are read only for LIKE operators; for every other operator they
            ' stay Nothing and PrepLikeValue is never reached.
            If Me.IsLikeOperator Then
                Me.Escape = e.@escape
                Me.Format = e.@format

                If Me.HasEscape Then
                    ' Produces a clause such as "ESCAPE '\'" when the escape attribute is "\".
                    Me.Suffix = "ESCAPE '" & Me.Escape & "'"
                End If
            End If

        End Sub


#Region " Id "
        Private _id As FilterOperator

        Public Property Id As FilterOperator
            Get
                Return Me._id
            End Get
            Private Set(value As FilterOperator)
                Me._id = value
            End Set
        End Property
#End Region

#Region " Name "
        Private _name As String

        Public Property Name As String
            Get
                Return Me._name
            End Get
            Private Set(value As String)
                Me._name = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Returns True if this operator expects a list of values; otherwise returns False.
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' <para>
        ''' Currently this returns True if the operator is an <em>In List</em> or <em>Not In List</em>; otherwise returns False.
        ''' </para>
        ''' </remarks>
        Public ReadOnly Property IsListOperator As Boolean
            Get
                Return (Me.Id And CType(OperatorFlags.ListOps, FilterOperator)) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Returns True if this operator does not require a value; otherwise returns False.
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' <para>
        ''' Currently this returns True if the operator is an <em>Is Null</em> or <em>Is Not Null</em>; otherwise returns False.
        ''' </para>
        ''' </remarks>
        Public ReadOnly Property IsNullOperator As Boolean
            Get
                Return (Me.Id And CType(OperatorFlags.NullOps, FilterOperator)) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Returns True if this operator is an HAS|HASANY|HASALL operator; otherwise returns False.
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' <para>
        ''' Currently this returns True if the operator is an <em>Has</em>, <em>Has All</em> or <em>Has Any</em> operator, and False otherwise.
        ''' </para>
        ''' </remarks>
        Public ReadOnly Property IsTagOperator As Boolean
            Get
                Return (Me.Id And CType(OperatorFlags.TagOps, FilterOperator)) <> 0
            End Get
        End Property

        Public Shared Function GetOperator(id As FilterOperator) As OperatorInfo
            Dim op As OperatorInfo = OperatorInfo.Items.GetValue(id)
            ' Throws instead of returning Nothing, so callers never get a null operator.
            If op Is Nothing Then Throw New KeyNotFoundException(String.Format("Filter Operator '{0}' not found!", id))
            Return op
        End Function

        Public Shared Function GetOperators(flags As OperatorFlags) As IEnumerable(Of OperatorInfo)
            Dim l As New List(Of OperatorInfo)

            For Each op In OperatorInfo.Items
                ' An operator is included only if all of its bits are set in flags, not just some
                ' of them.
                If (CInt(flags) And CInt(op.Id)) = CInt(op.Id) Then l.Add(op)
            Next

            Return l
        End Function


#Region " SQL "
        Private _sql As String

        Friend Property SQL As String
            Get
                Return Me._sql
            End Get
            Private Set(value As String)
                Me._sql = value
            End Set
        End Property
#End Region


#Region " Suffix "
        Private _suffix As String

        Friend Property Suffix As String
            Get
                Return Me._suffix
            End Get
            Private Set(value As String)
                Me._suffix = value
            End Set
        End Property

        Friend ReadOnly Property HasSuffix As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Suffix)
            End Get
        End Property
#End Region


#Region " Escape "
        Private ReadOnly Escape As String

        Private ReadOnly Property HasEscape As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Escape)
            End Get
        End Property
#End Region

#Region " Format "
        Private ReadOnly Format As String

        Private ReadOnly Property HasFormat As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Format)
            End Get
        End Property
#End Region


        Private ReadOnly Property IsLikeOperator As Boolean
            Get
                Return (Me.Id And CType(OperatorFlags.LikeOps, FilterOperator)) <> 0
            End Get
        End Property


        Friend Shared Sub InitOperators(parent As XElement)
            For Each e In parent.Elements("operator")
                OperatorInfo.Items.Add(New OperatorInfo(e))
            Next
        End Sub

        ''' <summary>
        ''' Prepares the value to be sent to the database by replacing user tokens and / or applying the instance's <see cref="Format"/>
        ''' to the value.
        ''' </summary>
        ''' <param name="value">A value.</param>
        ''' <param name="type">The type of value, typically <see cref="QueryColumn.ReturnType"/>.</param>
        ''' <returns>An object.</returns>
        ''' <exception cref="ArgumentException">
        ''' Thrown if the instance does not accept a null value but <em>value</em> is null,
        ''' or if the instance is a list operator and <em>value</em> is null or an empty string, e.g. <see cref="String.Empty"/>.
        ''' </exception>
        ''' <remarks>
        ''' <para>
        ''' Null values are only accepted if <see cref="IsNullOperator"/> is True.
        ''' </para>
        ''' <para>
        ''' If <em>type</em> is <see cref="GetType(String)">String</see> then the value will be applied to the <see cref="Format"/> if appropriate. String
        ''' values are also substituted with the current user's ID or name where they contain the corresponding token.
        ''' </para>
        ''' </remarks>
        Friend Function PrepValue(value As Object, type As Type) As Object
            ' Null operators return the value as given, with no checks.
            If Not Me.IsNullOperator Then
                If value Is Nothing Then Throw New ArgumentException(String.Format("The '{0}' operator does not support a null value!", Me.Name))

                If type Is GetType(String) Then
                    ' Tokens are replaced only for EQ and NE on string columns, and only when the
                    ' whole value equals the token.
                    If Me.Id = FilterOperator.EQ OrElse Me.Id = FilterOperator.NE Then
                        Select Case CStr(value)
                            Case "$CURRENT_USER_ID$" : value = User.GetCurrentUser.Name
                            Case "$CURRENT_USER_NAME$" : value = User.GetCurrentUser.DisplayName
                        End Select
                    End If
                End If

                If Me.IsLikeOperator Then
                    value = Me.PrepLikeValue(CStr(value))
                ElseIf Me.IsListOperator AndAlso String.IsNullOrWhiteSpace(CStr(value)) Then
                    ' Whitespace-only values count as empty here.
                    Throw New ArgumentException(String.Format("The '{0}' operator does not support a null or empty value!", Me.Name))
                End If
            End If

            Return value
        End Function

        Private Function PrepLikeValue(value As String) As String
            If Me.HasEscape Then

                ' The escape character must be doubled first; otherwise the escapes added for the
                ' wildcards below would be doubled again. With escape "\", "50%_a" becomes
                ' "50\%\_a".
                value = value.Replace(Me.Escape, Me.Escape & Me.Escape)
                value = value.Replace("%", Me.Escape & "%")
                value = value.Replace("_", Me.Escape & "_")
                value = value.Replace("[", Me.Escape & "[")
                value = value.Replace("]", Me.Escape & "]")
            End If

            If Me.HasFormat Then
                ' Applied after escaping, so wildcards in the format (such as "{0}%") stay active
                ' while those in the user's value are literal.
                value = String.Format(Me.Format, value)
            End If

            Return value
        End Function

    End Class

End Namespace
