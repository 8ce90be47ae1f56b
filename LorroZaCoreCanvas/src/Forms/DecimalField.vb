Imports System.Runtime.Serialization
Imports LorroZa.Core.Extensions
Imports Sydatra.Data.Types

Namespace Forms
    ''' <summary>
    ''' Number field whose typed text is kept in RawValue and is parsed only when the field is
    ''' validated or saved.
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public NotInheritable Class DecimalField
        Inherits ExtensionField(Of DecimalColumn)

        ' The default format pattern, if not overridden by the column.
        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property Format As String

        ' The format pattern as defined by the Column.
        Public Property ColumnFormat As String

        ' The raw string decimal value which will be converted to an Decimal value if valid.
        Public Property RawValue As String

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                ColumnFormat = Column.GetFormat()

                ' A Format saved with the design takes priority. The column's format is used only
                ' when no Format was saved.
                If String.IsNullOrWhiteSpace(Format) Then
                    Format = ColumnFormat
                End If

                Dim value As Decimal? = GetColumnValue(ctx)
                If value.HasValue Then
                    ' The text uses the current culture, which is also the culture
                    ' Decimal.TryParse reads it back with.
                    RawValue = value.Value.ToString()
                End If
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            If Column IsNot Nothing Then
                ' Pull in the column format for use in the designer
                ColumnFormat = Column.GetFormat()
            End If
        End Sub

        Public Overrides Function SaveDesign() As Boolean
            Return MyBase.SaveDesign() AndAlso IsValid(Format)
        End Function

        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' ConvertRawValue throws on text it cannot parse, so a bad entry stops the save
            ' instead of clearing the column.
            SetColumnValue(ctx, ConvertRawValue())

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField Then Return False

            Dim value As Decimal? = ConvertRawValue()
            If Not value.HasValue Then
                If IsRequired Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, GetLabel())
                End If
            Else
                ' A limit the column leaves unset falls back to the column's absolute bound, so
                ' both comparisons always have an end to test against.
                Dim min = (If(Me.Column.Min, Me.Column.AbsoluteMin)).ToDecimal(Nothing)
                Dim max = (If(Me.Column.Max, Me.Column.AbsoluteMax)).ToDecimal(Nothing)

                ' The message names only the limit the column actually sets. When the column sets
                ' both limits, both are named.
                If value < min Then
                    If Me.Column.Max Is Nothing Then
                        ' Column limited by minimum only.
                        Throw New ValidationException(My.Resources.VALUE_LESS_THAN_MIN, Column.FormatValue(min))
                    Else
                        ' Only possible if size definition fails to catch it.
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Column.FormatValue(min), Column.FormatValue(max))
                    End If
                ElseIf value > max Then
                    If Me.Column.Min Is Nothing Then
                        ' Column limited by maximum only.
                        Throw New ValidationException(My.Resources.VALUE_GREATER_THAN_MAX, Column.FormatValue(max))
                    Else
                        ' Only possible if size definition fails to catch it.
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Column.FormatValue(min), Column.FormatValue(max))
                    End If
                Else
                    ' SqlDecimal reports the digits the value carries. For example, 12.345 has
                    ' precision 5 and scale 3, so it passes a DataSize of 5 but fails a DataScale
                    ' of 2.
                    Dim sqlValue = New System.Data.SqlTypes.SqlDecimal(value.Value)
                    ' Total digits are checked before decimal places, so a value over both limits
                    ' reports too many digits.
                    If sqlValue.Precision > Me.Column.DataSize Then
                        Throw New ValidationException(My.Resources.VALUE_TOO_MANY_DIGITS, Me.Column.DataSize)
                    End If
                    If sqlValue.Scale > Me.Column.DataScale Then
                        ' This is a bit obtuse. If we let it slide, the database will just round 
                        ' off the extra digits. However, the user would never know. For the sake
                        ' of accuracy we do not allow too many decimal places to be entered.
                        Throw New ValidationException(My.Resources.VALUE_TOO_MANY_DECIMAL_PLACES, Me.Column.DataScale)
                    End If
                End If
            End If

            Return True
        End Function

        Private Function ConvertRawValue() As Decimal?
            Dim value As Decimal? = Nothing

            If Not String.IsNullOrWhiteSpace(Me.RawValue) Then
                Dim tmp As Decimal
                ' Text that cannot be parsed throws. Blank or whitespace-only text means no value.
                If Not Decimal.TryParse(Me.RawValue, tmp) Then
                    Throw New ValidationException(My.Resources.VALUE_INVALID_DECIMAL)
                End If

                value = tmp
            End If

            Return value
        End Function

        Private Function GetColumnValue(ctx As ICanvasContext) As Decimal?
            Dim columnValue = ctx.GetObject(Column)

            If columnValue Is Nothing Then
                Return Nothing
            Else
                Return CDec(columnValue)
            End If
        End Function

        Private Sub SetColumnValue(ctx As ICanvasContext, val As Decimal?)
            If val.HasValue Then
                ctx.SetObject(Column, val.Value)
            Else
                ctx.SetObject(Column, Nothing)
            End If
        End Sub
    End Class
End Namespace
