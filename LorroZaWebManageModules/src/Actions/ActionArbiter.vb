' Keeps an action object as JSON and turns it back into a typed target on demand. The object
' constructor records the object's runtime type with the base class and encodes the object into
' Json. Load decodes Json into InnerTarget using that target type. Save and Commit run the
' validation and error-check steps, then re-encode Target so that Json reflects the current state.
Imports Sydatra.Client.Serialization
Imports LorroZa.Web.UI.FeatureSets

Namespace Actions

    ''' <summary>
    ''' Programmatically handles the many actions that can be performed exclusively on a action object
    ''' </summary>
    Public Class ActionArbiter

        Inherits Arbiter

        Public Property Json As String

        Public Property Data As String

        ''' <summary>
        ''' Casts InnerTarget to ActionUIO, so it assumes the decoded target is an action.
        ''' </summary>
        Private ReadOnly Property Action As ActionUIO
            Get
                Return Me.InnerTarget
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal obj As Object)
            MyBase.New(obj.GetType)
            Me.Json = JsonNet.Encode(obj)

            Me.Errors.Items.Clear()
        End Sub

        Public Overrides Sub Load()
            ' Load decodes only when no target is set yet. A target that is already loaded or
            ' assigned is kept, and Json is not read again.
            If Me.InnerTarget Is Nothing Then

                Me.InnerTarget = JsonNet.Decode(Me.Json, GetTargetType())

                ValidateAction()

                CheckForErrors()

            End If

        End Sub

        Public Overrides Sub Save()
            ValidateAction()
            CheckForErrors()

            Json = JsonNet.Encode(Me.Target)
        End Sub

        Public Overrides Sub Commit()
            ValidateAction()
            CheckForErrors()

            Json = JsonNet.Encode(Me.Target)
        End Sub

        Private Sub ValidateAction()

        End Sub

        Private Sub CheckForErrors()

        End Sub

    End Class

End Namespace
