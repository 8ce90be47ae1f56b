' Turns a configured Text into a boolean during Load: tags in Text are replaced through the canvas
' context, the result is parsed, and any problem is added as an error on the element under the
' given prefix. Value is recomputed only when Text is non-blank, so a stored Value is kept
' otherwise.
Imports System.Runtime.Serialization

Namespace Canvas

  ''' <summary>
  ''' Represents a boolean property.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.garvira.com/v6.0.0/canvas")> _
  Public NotInheritable Class BooleanProperty

    <DataMember(Order:=1, EmitDefaultValue:=False)> Public Property Text As String
    <DataMember(Order:=2)> Public Property Value As Boolean

    Public Sub Load(ctx As ICanvasContext, e As Element, prefix As String)

      If Not String.IsNullOrWhiteSpace(Me.Text) Then
        'set default
        Me.Value = False

        'apply tags
        Dim temp As String = Nothing
        If Not ctx.ReplaceTags(Me.Text, temp) Then
          e.AddError(String.Format("{0}: Text contains Data Tag errors.", prefix))
          Return
        End If

        'validate
        If Not String.IsNullOrWhiteSpace(temp) Then
          Dim b As Boolean = False
          Dim i As Int32 = 0
          If Boolean.TryParse(temp, b) Then
            Me.Value = b
          ElseIf Int32.TryParse(temp, i) Then
            Me.Value = (i <> 0)
          Else
            e.AddError(String.Format("{0}: Failed to convert Text to a boolean.", prefix))
          End If
        End If
      End If

    End Sub

    Public Sub HashProperty(hash As Sydatra.Core.Security.IncrementalHash)

      ' The hash covers the configured Text rather than the value it resolves to, so Value counts
      ' only when no Text is set.
      If Not String.IsNullOrWhiteSpace(Me.Text) Then
        hash.Apply(Me.Text)
      Else
        hash.Apply(Me.Value)
      End If

    End Sub

  End Class

End Namespace
