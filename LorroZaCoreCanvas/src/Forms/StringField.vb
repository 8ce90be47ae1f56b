' Binds a form field to a string column through Value. LoadActual copies the stored text in, and
' SaveField writes it back, storing Nothing for blank or whitespace-only text. ValidateField
' treats whitespace-only text as empty. Otherwise it rejects markup first and then checks the
' untrimmed length against the column's limits. No LoadDesign override exists, so design loading
' is left to the base class.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Sydatra.Core
Imports Sydatra.Core.Extensions

Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security

#End Region

Namespace Forms

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace := "http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class StringField
        Inherits ExtensionField(Of StringColumn)

#Region " Properties "

        Public Property Value As String

#End Region

#Region " Load "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then Me.Value = GetValue(ctx)
        End Sub

#End Region

#Region " Save "

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            Me.SetValue(ctx, Me.Value)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            ' "   " counts as empty here, and SetValue also stores it as Nothing.
            If String.IsNullOrWhiteSpace(Me.Value) Then
                If Me.IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            Else
                ' Markup is rejected before any length check.
                If Me.Value.ContainsMarkup() Then Throw New ValidationException(My.Resources.MARKUP_NOT_ALLOWED)

                ' Limits are character counts taken from the untrimmed Value. With Min=3 and Max
                ' unset, "ab" gives VALUE_TOO_SHORT with 3. With Min=3 and Max=5, "abcdef" gives
                ' VALUE_NOT_BETWEEN_TEXT with 3 and 5. Unlike the numeric fields, the raw numbers
                ' are passed rather than column-formatted ones.
                Dim min = (If(Me.Column.Min, Column.AbsoluteMin)).ToInt32(Nothing)
                Dim max = (If(Me.Column.Max, Column.AbsoluteMax)).ToInt32(Nothing)
                If Me.Value.Length < min Then
                    If Me.Column.Max Is Nothing Then
                        Throw New ValidationException(My.Resources.VALUE_TOO_SHORT, min)
                    Else
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN_TEXT, min, max)
                    End If
                ElseIf Me.Value.Length > max Then
                    If Me.Column.Min Is Nothing Then
                        Throw New ValidationException(My.Resources.VALUE_TOO_LONG, max)
                    Else
                        Throw New ValidationException(My.Resources.VALUE_NOT_BETWEEN_TEXT, min, max)
                    End If
                End If
            End If

            Return True
        End Function

#End Region

#Region " Helper "

        Private Function GetValue(ByVal ctx As ICanvasContext) As String
            Dim value = ctx.GetObject(Me.Column)
            If value Is Nothing Then Return Nothing

            Return CStr(value)
        End Function

        Private Sub SetValue(ByVal ctx As ICanvasContext, ByVal val As String)
            ' Whitespace-only text is stored as Nothing, not as spaces.
            If Not String.IsNullOrWhiteSpace(val) Then
                ctx.SetObject(Me.Column, val)
            Else
                ctx.SetObject(Me.Column, Nothing)
            End If
        End Sub

#End Region

    End Class

End Namespace
