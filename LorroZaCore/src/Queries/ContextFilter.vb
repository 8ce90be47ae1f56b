' Builds filters from configured SQL templates plus a dictionary of named values, together with
' the factory that reads those templates from XML. ContextFilterFactory takes an id, SQL, joins
' and an optional class name from an element, optionally inheriting missing parts from a base
' definition. CreateFilter then builds either a plain ContextFilter or the named subclass. The
' filter formats its template with the shared index and binds each entry as key plus index, so
' placeholders must be written as ":key{0}" for the names to meet.
Imports NHibernate
Imports Sydatra.Data

Namespace Queries

    Friend Class ContextFilter : Inherits FilterExpression

        Private ReadOnly SQL As String
        Protected ReadOnly Values As Dictionary(Of String, Object)

        Friend Sub New(ByVal def As ContextFilterFactory, ByVal filterValues As IDictionary(Of String, Object))
            Me.SQL = def.FilterSQL
            Me.JoinIDs.AddRange(def.JoinIDs)
            If filterValues Is Nothing Then
                Me.Values = New Dictionary(Of String, Object)
            Else
                ' The caller's dictionary is copied, so later changes to it do not reach the
                ' filter; a null argument becomes an empty dictionary.
                Me.Values = New Dictionary(Of String, Object)(filterValues)
            End If
        End Sub

        Friend Overrides Sub SetParameters(ByVal q As IQuery, ByRef index As Integer)

            If Me.Values Is Nothing Then Exit Sub

            For Each param As KeyValuePair(Of String, Object) In Me.Values
                ' Each entry becomes a parameter named key plus index; for example, key "entityId"
                ' at index 2 binds "entityId2".
                SetParameter(q, param.Key & CStr(index), param.Value)
            Next

        End Sub

        Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String
            ' The template's {0} receives the index, so any other literal braces in the SQL must
            ' be doubled for String.Format.
            Return String.Format(Me.SQL, index)
        End Function

        ''' <summary>
        ''' Returns False for a missing key; for a present key it assigns the converted text to
        ''' value even when that text is blank, and returns whether it has non-whitespace
        ''' characters.
        ''' </summary>
        Protected Function GetStringValue(ByVal key As String, ByRef value As String) As Boolean

            Dim o As Object = Nothing
            If Not Me.Values.TryGetValue(key, o) Then
                Return False
            Else
                value = CStr(o)
                Return Not String.IsNullOrWhiteSpace(value)
            End If

        End Function

        Protected Function HasStringValue(ByVal key As String) As Boolean

            Dim o As Object = Nothing
            If Not Me.Values.TryGetValue(key, o) Then
                Return False
            Else
                Return Not String.IsNullOrWhiteSpace(CStr(o))
            End If

        End Function

        Protected Function PrepareContains(ByVal text As String,
                                           Optional ByVal escape As String = "~") As String

            Return PrepareLike("%{0}%", text, escape)

        End Function

        Protected Function PrepareLike(ByVal format As String, ByVal text As String,
                                       ByVal escape As String) As String

            ' The escape character is doubled first, because doing it later would double the
            ' escapes inserted for the other characters. For example, "50%_x" with "~" becomes
            ' "50~%~_x", and PrepareContains wraps it as "%50~%~_x%"; this matches literally only
            ' when the LIKE clause declares the same escape character.
            text = text.Replace(escape, escape & escape)
            text = text.Replace("%", escape & "%")
            text = text.Replace("_", escape & "_")
            text = text.Replace("[", escape & "[")
            text = text.Replace("]", escape & "]")
            Return String.Format(format, text)

        End Function

        Private Shared Sub SetParameter(ByVal q As IQuery, ByVal name As String, ByVal val As Object)

            If val Is Nothing Then
                ' A null value is bound as a null string, since its type cannot be inspected.
                q.SetString(name, Nothing)
                Exit Sub
            End If

            Dim vType As System.Type = val.GetType()

            ' String is matched before the enumerable fallback, which matters because String
            ' itself implements IEnumerable(Of Char).
            Select Case vType
                Case GetType(DateTime)
                    q.SetDateTime(name, CDate(val))
                Case GetType(Decimal)
                    q.SetParameter(Of Decimal)(name, CDec(val))
                Case GetType(Integer)
                    q.SetInt32(name, CInt(val))
                Case GetType(Long)
                    q.SetInt64(name, CLng(val))
                Case GetType(String)
                    q.SetString(name, val, Integer.MaxValue)
                Case Else
                    Dim arg As System.Type = Nothing
                    ' Any other type is accepted only if it implements a generic IEnumerable(Of
                    ' T); non-generic collections and all other objects throw.
                    If IsEnumerable(vType, arg) Then
                        SetParameter(q, name, val, arg)
                    Else
                        Throw New NotSupportedException(
                            String.Format("Value Type '{0}' not supported!", vType.Name))
                    End If

            End Select

        End Sub

        Private Shared Sub SetParameter(ByVal q As IQuery, ByVal name As String,
                                        ByVal val As Object, ByVal arg As System.Type)

            If arg Is GetType(Integer) Then
                Dim v As IEnumerable(Of Integer) = CType(val, IEnumerable(Of Integer))
                ' Sequences are flattened into one space-separated string, so a List(Of Integer)
                ' holding 4 and 7 binds "4 7"; other element types are joined through their
                ' ToString.
                q.SetString(name, String.Join(" ", v), Integer.MaxValue)
            Else
                Dim v As IEnumerable(Of Object) = System.Linq.Enumerable.Cast(Of Object)(CType(val, System.Collections.IEnumerable))
                q.SetString(name, String.Join(" ", v), Integer.MaxValue)

            End If

        End Sub

        Private Shared Function IsEnumerable(ByVal valType As System.Type, ByRef arg As System.Type) As Boolean

            arg = Nothing

            ' Takes the first generic IEnumerable interface found and reports its element type
            ' through arg.
            Dim ifx As System.Type = (From interf As System.Type In valType.GetInterfaces
                               Where interf.IsGenericType AndAlso
                                     interf.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )) _
                               ).FirstOrDefault()

            If ifx Is Nothing Then
                Return False
            End If

            Dim args As System.Type() = ifx.GetGenericArguments()
            arg = args(0)
            Return True

        End Function

    End Class

    Public NotInheritable Class ContextFilterFactory : Inherits FilterFactory

        Private ReadOnly ClassName As String

        Friend Sub New(ByVal e As XElement)

            MyBase.New(e.@id)

            If e.@class IsNot Nothing Then
                ClassName = e.@class
            End If
            ' SQL comes from the sql attribute, else the filterSQL attribute, else a filterSQL
            ' child element; when none is present, FilterSQL stays unset.
            If e.@sql IsNot Nothing Then
                FilterSQL = e.@sql
            ElseIf e.@filterSQL IsNot Nothing Then
                FilterSQL = e.@filterSQL
            ElseIf e.Elements("filterSQL").FirstOrDefault() IsNot Nothing Then
                FilterSQL = QuerySQL.CleanValue(e.Elements("filterSQL").First())
            End If
            If e.@joins IsNot Nothing Then
                Me.AddJoinIDs(e.@joins)
            End If

        End Sub

        ''' <summary>
        ''' Each part missing from the element falls back to the base definition; joins given on the
        ''' element replace the base joins rather than adding to them.
        ''' </summary>
        Friend Sub New(ByVal e As XElement, ByVal def As ContextFilterFactory)

            MyBase.New(e.@id)

            If e.@class IsNot Nothing Then
                ' always override
                ClassName = e.@class
            Else
                ClassName = def.ClassName
            End If

            If e.@sql IsNot Nothing Then
                FilterSQL = e.@sql
            ElseIf e.@filterSQL IsNot Nothing Then
                FilterSQL = e.@filterSQL
            ElseIf e.Elements("filterSQL").FirstOrDefault() IsNot Nothing Then
                FilterSQL = QuerySQL.CleanValue(e.Elements("filterSQL").First())
            Else
                FilterSQL = def.FilterSQL
            End If

            If e.@joins IsNot Nothing Then
                Me.AddJoinIDs(e.@joins)
            Else
                ' copy joins from definition
                Me.JoinIDs.AddRange(def.JoinIDs)
            End If

        End Sub

        Public Function CreateFilter(ByVal values As IDictionary(Of String, Object)) As FilterExpression

            If String.IsNullOrWhiteSpace(ClassName) Then
                Return New ContextFilter(Me, values)
            Else
                ' The named type is loaded with Type.GetType, so its name must be
                ' assembly-qualified unless the type lives in this assembly or mscorlib. The type
                ' must also have a public or non-public constructor taking exactly
                ' (ContextFilterFactory, IDictionary(Of String, Object)).
                Return CType(
                        System.Type.GetType(ClassName).GetConstructor(
                                Reflection.BindingFlags.Instance Or
                                Reflection.BindingFlags.Public Or
                                Reflection.BindingFlags.NonPublic,
                                Nothing, New System.Type() {GetType(ContextFilterFactory),
                                                     GetType(IDictionary(Of String, Object))}, Nothing
                                ).Invoke(New Object() {Me, values}),
                        FilterExpression)
            End If

        End Function

        Public Function CreateFilter(ByVal key As String, ByVal value As Object) As FilterExpression

            ' Convenience overload for a single named value.
            Dim values As New Dictionary(Of String, Object) From {
                {key, value}
            }

            Return CreateFilter(values)

        End Function

    End Class

End Namespace
