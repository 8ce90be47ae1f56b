' Binds a form field to an Int64 column and keeps the user's entry as text in RawValue. LoadActual
' copies the stored number into RawValue and defaults Format from the column. ValidateField parses
' RawValue through ConvertRawValue and checks the result against the column's bounds. SaveField
' parses it again and writes either the number or Nothing back through the context. It throws the
' same parse error for text that ValidateField would reject.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Sydatra.Core

Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security

#End Region

Namespace Forms

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace := "http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class Int32Field
        Inherits ExtensionField(Of Int32Column)

#Region " Properties "

        ''' <summary>
        ''' Only Format carries DataMember, so ColumnFormat and RawValue are not written by the data
        ''' contract.
        ''' </summary>
        <DataMember(Order := 1, EmitDefaultValue := False)>
        Public Property Format As String

        Public Property ColumnFormat As String

        Public Property RawValue As String

#End Region

#Region " Load "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                ColumnFormat = Column.GetFormat()
                ' A Format already set on the field is kept. Only a blank or whitespace Format
                ' takes the column's format.
                If String.IsNullOrWhiteSpace(Format) Then Format = ColumnFormat
                Dim v = Me.GetColumnValue(ctx)
                ' An empty column leaves RawValue as it was. ToString writes plain digits with no
                ' group separators.
                If v.HasValue Then Me.RawValue = v.Value.ToString()
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            If Column IsNot Nothing Then ColumnFormat = Column.GetFormat()
        End Sub

#End Region

#Region " Save "

        Public Overrides Function SaveDesign() As Boolean
            If Not MyBase.SaveDesign() Then Return False
            ' Fails when the base design save fails. Otherwise it succeeds only if the base
            ' IsValid check accepts Format.
            Return MyBase.IsValid(Format)
        End Function

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' Blank text stores Nothing. Text that does not parse throws before anything is
            ' written.
            Me.SetColumnValue(ctx, Me.ConvertRawValue())

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            Dim value = Me.ConvertRawValue()
            If Not value.HasValue Then
                If Me.IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            Else
                ' An unset Min or Max falls back to the column's absolute limit, and the message
                ' names only the configured side. With Min=10 and Max unset, 5 gives
                ' VALUE_LESS_THAN_MIN for 10. With Min=10 and Max=20, 25 gives VALUE_NOT_BETWEEN
                ' for 10 and 20.
                Dim min = (If(Me.Column.Min, Column.AbsoluteMin)).ToInt32(Nothing)
                Dim max = (If(Me.Column.Max, Column.AbsoluteMax)).ToInt32(Nothing)

                If value.Value < min Then
                    If Me.Column.Max Is Nothing Then
                        Throw New ValidationException(My.Resources.VALUE_LESS_THAN_MIN, Me.Column.FormatValue(min))
                    Else
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Me.Column.FormatValue(min), Me.Column.FormatValue(max))
                    End If
                ElseIf value.Value > max Then
                    If Me.Column.Min Is Nothing Then
                        Throw New ValidationException(My.Resources.VALUE_GREATER_THAN_MAX, Me.Column.FormatValue(max))
                    Else
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN, Me.Column.FormatValue(min), Me.Column.FormatValue(max))
                    End If
                End If
            End If

            Return True
        End Function

#End Region

#Region " Helpers "

        Private Function ConvertRawValue() As Int32?
            Dim result As Int32? = Nothing
            If Not String.IsNullOrWhiteSpace(Me.RawValue) Then
                Dim value As Integer = Nothing
                ' Surrounding spaces, a leading sign and group separators are accepted, but
                ' decimals are not. The Nothing provider means the current culture's separators
                ' apply. With comma grouping, " -1,234 " yields -1234, while "12.5" or
                ' "3000000000" (above Int32.MaxValue) throw VALUE_INVALID_INT32.
                Dim style = System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowThousands

                If Integer.TryParse(Me.RawValue, style, Nothing, value) Then
                    result = value
                Else
                    Throw New ValidationException(My.Resources.VALUE_INVALID_INT32)
                End If
            End If
            Return result
        End Function

        Private Function GetColumnValue(ByVal ctx As ICanvasContext) As Int32?
            Dim value = ctx.GetObject(Me.Column)
            If value Is Nothing Then Return Nothing

            Return CInt(value)
        End Function

        Private Sub SetColumnValue(ByVal ctx As ICanvasContext, ByVal val As Int32?)
            If val.HasValue Then
                ctx.SetObject(Me.Column, val.Value)
            Else
                ctx.SetObject(Me.Column, Nothing)
            End If
        End Sub

#End Region

    End Class

End Namespace
