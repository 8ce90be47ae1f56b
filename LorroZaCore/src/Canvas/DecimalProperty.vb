' Turns a configured Text into an optional decimal. Load resets Value to Nothing, replaces tags,
' and parses the result. Errors are added to the element under the prefix. Value survives only
' when Text is blank. Because EmitDefaultValue is False, a Nothing Value is left out of the
' serialized form.
Imports System.Runtime.Serialization

Namespace Canvas

  ''' <summary>
  ''' Represents a nullable property.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.garvira.com/v6.0.0/canvas")> _
  Public NotInheritable Class DecimalProperty

    <DataMember(Order:=1, EmitDefaultValue:=False)> Public Property Text As String
    <DataMember(Order:=2, EmitDefaultValue:=False)> Public Property Value As Nullable(Of Decimal)

    Public ReadOnly Property HasValue As Boolean
      Get
        Return Me.Value.HasValue
      End Get
    End Property

    Public Sub Load(ctx As ICanvasContext, e As Element, prefix As String)

      If Not String.IsNullOrWhiteSpace(Me.Text) Then
        'set default
        Me.Value = Nothing

        'apply tags
        Dim temp As String = Nothing
        ' On a tag error Value stays Nothing, so HasValue is False afterwards.
        If Not ctx.ReplaceTags(Me.Text, temp) Then
          e.AddError(String.Format("{0}: Text contains Data Tag errors.", prefix))
          Return
        End If

        'validate
        If Not String.IsNullOrWhiteSpace(temp) Then
          Dim d As Decimal = 0
          ' The parse uses the current culture's number format, so under a culture whose decimal
          ' separator is a period "12.50" gives 12.50. A blank result is not an error and leaves
          ' Nothing.
          If Decimal.TryParse(temp, d) Then
            Me.Value = d
          Else
            e.AddError(String.Format("{0}: Failed to convert Text to a decimal.", prefix))
          End If
        End If
      End If

    End Sub

    Public Sub HashProperty(hash As Sydatra.Core.Security.IncrementalHash)

      ' Text takes precedence, so two properties with the same Text hash alike whatever they
      ' resolve to.
      If Not String.IsNullOrWhiteSpace(Me.Text) Then
        hash.Apply(Me.Text)
      Else
        hash.Apply(Me.Value)
      End If

    End Sub

  End Class

End Namespace
