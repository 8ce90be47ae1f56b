' Binds an entity's Name to a form field. LoadActual reads the name and derives the label from the
' entity's type. ValidateField trims the value and checks that it is present when required, free
' of markup and within the length limit. SaveField writes the value back to the context entity,
' adding a file-name character check for entities whose type custom ID is "sys.file".
Imports LorroZa.Services
Imports LorroZa.Core.Security
Imports LorroZa.Core.Processes
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Text
Imports Sydatra.Core.Extensions

Namespace Forms

    ''' <summary>
    ''' Represents a <see cref="LorroZa.Core.EntityBase.Name"/> field.
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class EntityNameField
        Inherits BuiltInField

        Private Const DEFAULT_LABEL As String = "Entity Name"
        Private Const LABEL_SUFFIX As String = " Name"
        ''' <summary>
        ''' Checked after trimming, so surrounding whitespace does not count toward the 255
        ''' characters.
        ''' </summary>
        Private Const MAX_LENGTH As Integer = 255

        ''' <summary>
        ''' Get or set the entity name.
        ''' </summary>
        Public Property Value As String

        ''' <summary>
        ''' The label falls back in three steps: the loaded entity's type name plus " Name", then
        ''' ctx.EntType's name plus " Name", then "Entity Name". A type named "Project" gives
        ''' "Project Name". Value is set only when an entity exists.
        ''' </summary>
        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)

            MyBase.LoadActual(ctx)
            Me.DefaultLabel = EntityNameField.DEFAULT_LABEL

            Dim e As EntityBase = ctx.GetEntity()
            If (Not (e) Is Nothing) Then
                Me.DefaultLabel = (e.Type.Name + EntityNameField.LABEL_SUFFIX)
                Me.Value = e.Name
            Else
                If (Not ctx.EntType Is Nothing) Then
                    Me.DefaultLabel = (ctx.EntType.Name + EntityNameField.LABEL_SUFFIX)
                End If
            End If
        End Sub

        Public Overrides Sub LoadDesign()

            MyBase.LoadDesign()
            Me.DefaultLabel = EntityNameField.DEFAULT_LABEL
        End Sub

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean

            If (Not MyBase.SaveField(ctx)) Then
                Return False
            End If

            Dim e As EntityBase = ctx.GetEntity()
            If (e Is Nothing) Then
                Throw New ValidationException(My.Resources.ENTITY_NOT_FOUND)
            End If

            ' A case-sensitive comparison, so only the exact custom ID "sys.file" triggers the
            ' check. A name containing "/" is rejected.
            If ((Not Me.Value Is Nothing) AndAlso ("sys.file".Equals(e.Type.CustomId))) Then

                Dim invalid() As Char = System.IO.Path.GetInvalidFileNameChars()

                If (Me.Value.Intersect(invalid).Any()) Then
                    ' The message lists only the printable invalid characters, as produced by
                    ' GetVisible.
                    Throw New ValidationException(My.Resources.INVALID_CHARACTERS, EntityNameField.GetVisible(invalid))
                End If
            End If

            ' A Nothing Value is assigned to the entity as it is.
            e.Name = Me.Value
            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean

            If (Not MyBase.ValidateField()) Then
                Return False
            End If

            ' Whitespace-only input becomes Nothing, so it counts as empty for IsRequired. The
            ' trimmed text is what SaveField later writes.
            Me.Value = Me.Value.TrimOrNull()
            If (Me.Value Is Nothing) Then

                If (Me.IsRequired) Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
                End If
            Else

                If (Me.Value.ContainsMarkup) Then
                    Throw New ValidationException(My.Resources.MARKUP_NOT_ALLOWED)
                End If

                If (Me.Value.Length > EntityNameField.MAX_LENGTH) Then
                    Throw New ValidationException(My.Resources.VALUE_TOO_LONG, EntityNameField.MAX_LENGTH)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Control characters are skipped because they cannot be shown. Each remaining character
        ''' gets a leading space, so the characters '&lt;' and '&gt;' give " &lt; &gt;".
        ''' </summary>
        Private Shared Function GetVisible(ByVal chars() As Char) As String

            Dim sb As New StringBuilder()

            For Each c As Char In chars
                If Not Char.IsControl(c) Then

                    sb.Append(" ").Append(c)
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
