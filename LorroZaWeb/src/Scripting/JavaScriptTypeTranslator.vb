Namespace Scripting

    Public Class JavaScriptTypeTranslator

        ''' <summary>
        ''' Checks run in this order and the first match wins. Any type that matches none of them
        ''' becomes "object".
        ''' </summary>
        Public Shared Function ToType(type As Type) As String
            Dim jsType As String = "object"

            If (IsArray(type)) Then
                jsType = "array"
            ElseIf (IsBoolean(type)) Then
                jsType = "boolean"
            ElseIf (IsDate(type)) Then
                jsType = "date"
            ElseIf (IsNumeric(type)) Then
                jsType = "number"
            ElseIf (IsString(type)) Then
                jsType = "string"
            End If

            Return jsType
        End Function

        Private Shared Function IsArray(type As Type) As Boolean
            ' String implements IEnumerable, so it must be excluded here or it would be reported
            ' as "array". Any other enumerable, dictionaries included, counts as an array.
            Return Not type.Equals(GetType(String)) AndAlso GetType(IEnumerable).IsAssignableFrom(type)
        End Function

        Private Shared Function IsBoolean(type As Type) As Boolean
            Return type.Equals(GetType(Boolean))
        End Function

        Private Shared Function IsDate(type As Type) As Boolean
            Return type.Equals(GetType(Date))
        End Function

        Private Shared Function IsNumeric(type As Type) As Boolean
            ' Comparisons are exact, so Nullable(Of Integer) or an enum based on Integer does not
            ' match and falls through to "object".
            Return type.Equals(GetType(Decimal)) OrElse
                type.Equals(GetType(Double)) OrElse
                type.Equals(GetType(Short)) OrElse
                type.Equals(GetType(Integer)) OrElse
                type.Equals(GetType(Long)) OrElse
                type.Equals(GetType(UShort)) OrElse
                type.Equals(GetType(UInteger)) OrElse
                type.Equals(GetType(ULong)) OrElse
                type.Equals(GetType(Single)) OrElse
                type.Equals(GetType(Byte))
        End Function

        Private Shared Function IsString(type As Type) As Boolean
            Return type.Equals(GetType(String))
        End Function

    End Class

End Namespace
