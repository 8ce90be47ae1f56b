Imports System.Runtime.Serialization
Imports LorroZa.Core.Extensions
Imports Sydatra.Data.Types

Namespace Forms
    ''' <summary>
    ''' Date field whose typed text is kept in RawValue and is parsed only when the field is
    ''' validated or saved.
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public NotInheritable Class DateField
        Inherits ExtensionField(Of DateTimeColumn)

        ' The default format pattern, if not overridden by the column.
        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property Format As String

        ' The format pattern as defined by the Column.
        Public Property ColumnFormat As String

        ' The raw string date value which will be converted to a DateTime value if valid.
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

                Dim value As DateTime? = GetColumnValue(ctx)
                If value.HasValue Then
                    ' A stored date is shown as the current culture's short date text whatever Format says.
                    RawValue = value.Value.ToString("d")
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
            ' A design is saved only when Format also passes IsValid.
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

            Dim value As DateTime? = ConvertRawValue()
            If Not value.HasValue Then
                If IsRequired Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, GetLabel())
                End If
            Else
                ' A limit the column leaves unset falls back to the column's absolute bound, so
                ' both comparisons always have an end to test against.
                Dim min = (If(Me.Column.Min, Me.Column.AbsoluteMin)).ToDateTime(Nothing)
                Dim max = (If(Me.Column.Max, Me.Column.AbsoluteMax)).ToDateTime(Nothing)

                ' The message names only the limit the column actually sets. When the column sets
                ' both limits, both are named.
                If value < min Then
                    If Me.Column.Max Is Nothing Then
                        ' Column limited by minimum only.
                        Throw New ValidationException(My.Resources.VALUE_BEFORE_MIN, Column.FormatValue(min))
                    Else
                        ' Only possible if size definition fails to catch it.
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Column.FormatValue(min), Column.FormatValue(max))
                    End If
                ElseIf value > max Then
                    If Me.Column.Min Is Nothing Then
                        ' Column limited by maximum only.
                        Throw New ValidationException(My.Resources.VALUE_AFTER_MAX, Column.FormatValue(max))
                    Else
                        ' Only possible if size definition fails to catch it.
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Column.FormatValue(min), Column.FormatValue(max))
                    End If
                End If
            End If

            Return True
        End Function

        Private Function ConvertRawValue() As DateTime?
            Dim value As DateTime? = Nothing

            If Not String.IsNullOrWhiteSpace(Me.RawValue) Then
                Dim tmp As DateTime
                ' Text that cannot be parsed throws. Blank or whitespace-only text means no date.
                If Not DateTime.TryParse(Me.RawValue, tmp) Then
                    Throw New ValidationException(My.Resources.VALUE_INVALID_DATE)
                End If

                value = tmp
            End If

            Return value
        End Function

        Private Function GetColumnValue(ctx As ICanvasContext) As DateTime?
            Dim columnValue = ctx.GetObject(Column)

            If columnValue Is Nothing Then
                Return Nothing
            Else
                Return CDate(columnValue)
            End If
        End Function

        Private Sub SetColumnValue(ctx As ICanvasContext, val As DateTime?)
            If val.HasValue Then
                ctx.SetObject(Column, val.Value)
            Else
                ctx.SetObject(Column, Nothing)
            End If
        End Sub
    End Class
End Namespace
