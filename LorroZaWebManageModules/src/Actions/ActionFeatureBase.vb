' Gives action editor features typed, index-based access to the parameters of the target action.
' The getter reads a parameter's Text and converts it to the requested type. It falls back to the
' type's default when the index is past the end, Text is null, the type is unsupported or the
' conversion throws. Both setters write back only to parameters that already exist and never grow
' the list.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Actions

    Public Class ActionFeatureBase(Of T As ActionUIO)

        Inherits Feature(Of T)

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)

        End Sub

        ''' <summary>
        ''' For example, with P = Integer and Text "42", Convert.ToInt32 returns 42. With Text "abc"
        ''' a FormatException is caught and 0 is returned. For an unsupported P such as Double,
        ''' result stays Nothing and the default is returned.
        ''' </summary>
        Protected Function GetParameterTextValue(Of P As IConvertible)(ByVal index As Integer) As P
            Dim result As Object = Nothing
            Dim value As P = Nothing

            Try
                If Me.Target.Parameters.Count > index Then
                    With Me.Target.Parameters(index)
                        If Not .Text Is Nothing Then
                            ' Select Case True runs the first Case whose type test holds. Only
                            ' Boolean, Date, Decimal, Integer and String are handled, and Date and
                            ' Decimal parsing follow the current culture.
                            Select Case True
                                Case GetType(P).Equals(GetType(Boolean))
                                    result = Convert.ToBoolean(.Text)
                                Case GetType(P).Equals(GetType(Date))
                                    result = Convert.ToDateTime(.Text)
                                Case GetType(P).Equals(GetType(Decimal))
                                    result = Convert.ToDecimal(.Text)
                                Case GetType(P).Equals(GetType(Integer))
                                    result = Convert.ToInt32(.Text)
                                Case GetType(P).Equals(GetType(String))
                                    result = Convert.ToString(.Text)
                            End Select
                        End If
                    End With
                End If

                value = CType(result, P)

            Catch ex As Exception
            End Try

            Return value
        End Function

        ''' <summary>
        ''' Null clears Text. Any other value is stored as text through Convert.ToString, so
        ''' GetParameterTextValue must later parse it back with the same type.
        ''' </summary>
        Protected Sub SetParameterTextValue(ByVal index As Integer, ByVal value As IConvertible)
            If Me.Target.Parameters.Count > index Then
                With Me.Target.Parameters(index)
                    If value Is Nothing Then
                        .Text = Nothing
                    Else
                        .Text = Convert.ToString(value)
                    End If
                End With
            End If

        End Sub

        ''' <summary>
        ''' Indexes at or beyond Parameters.Count are ignored without error, the same bounds rule
        ''' the text setter uses.
        ''' </summary>
        Protected Sub SetParameterNameValue(ByVal index As Integer, ByVal value As String)
            If Me.Target.Parameters.Count > index Then
                Me.Target.Parameters(index).Name = value
            End If

        End Sub

    End Class

End Namespace
