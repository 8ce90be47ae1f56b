' Gives features built on an Action typed, position-based access to its parameters. Values are
' stored as strings through SetParameterValue and converted back on read by GetParameterValue,
' using the current culture both ways. An index past the end of the list reads as Nothing or
' default and is ignored on write, so callers never get an out-of-range error for large indexes.
Imports Sydatra.Client
Imports Sydatra.Client.Serialization
Imports LorroZa.Web.UI.FeatureSets

Namespace Actions

    Public Class ActionFeature(Of T As Action)
        Inherits Feature(Of T)

#Region "Constructors"

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The index is zero-based. When it is beyond the last parameter, the result is Nothing.
        ''' </summary>
        Protected Function GetParameterLabel(index As Integer) As String
            Dim label As String = Nothing
            If Target.Parameters.Count > index Then label = Target.Parameters(index).Label
            Return label
        End Function
        ''' <summary>
        ''' The result is converted only for Boolean, Date, Decimal, Integer and String. Any other
        ''' P, a Nothing value, a missing index, or a failed conversion returns the default of P
        ''' (for example Integer "12" gives 12, while "abc" is caught and gives 0).
        ''' </summary>
        Protected Function GetParameterValue(Of P As {IConvertible})(index As Integer) As P
            Dim dataValue As Object = Nothing
            Dim val As P = Nothing
            Try
                If Target.Parameters.Count > index Then
                    With Target.Parameters(index)
                        If .Value Is Nothing Then
                        Else
                            ' Select Case True picks the first Case whose test is True, here the
                            ' one that matches P.
                            Select Case True
                                Case GetType(P).Equals(GetType(Boolean))
                                    dataValue = Convert.ToBoolean(.Value)
                                Case GetType(P).Equals(GetType(Date))
                                    dataValue = Convert.ToDateTime(.Value)
                                Case GetType(P).Equals(GetType(Decimal))
                                    dataValue = Convert.ToDecimal(.Value)
                                Case GetType(P).Equals(GetType(Integer))
                                    dataValue = Convert.ToInt32(.Value)
                                Case GetType(P).Equals(GetType(String))
                                    dataValue = Convert.ToString(.Value)
                            End Select
                        End If
                    End With
                End If
                ' dataValue already holds the exact type P, so this CType only unboxes it.
                If dataValue IsNot Nothing Then val = CType(dataValue, P)
            Catch ex As Exception
            End Try
            Return val
        End Function

        Protected Sub SetParameterLabel(index As Integer, value As String)
            If Target.Parameters.Count > index Then Target.Parameters(index).Label = value
        End Sub
        ''' <summary>
        ''' Non-null values are stored as strings, so GetParameterValue(Of Boolean) reads back True
        ''' after SetParameterValue(0, True), which stored "True".
        ''' </summary>
        Protected Sub SetParameterValue(index As Integer, value As IConvertible)
            If Target.Parameters.Count > index Then
                With Target.Parameters(index)
                    If value Is Nothing Then
                        .Value = Nothing
                    Else
                        ' Convert.ToString uses the current culture, so dates and decimals
                        ' round-trip only while the culture stays the same.
                        .Value = Convert.ToString(value)
                    End If
                End With
            End If
        End Sub

#End Region

    End Class

End Namespace
