' Moves an action between its JSON text and an object. The object constructor serializes the given
' object into Json and records its runtime type with the base Arbiter. Load decodes that text back
' into the inner target, and Save and Commit re-encode the target into Json. Load must run before
' Save or Commit so that there is a target to encode.
Imports Sydatra.Client
Imports Sydatra.Client.Serialization
Imports LorroZa.Web.UI.FeatureSets

Namespace Actions

    Public Class ActionArbiter
        Inherits Arbiter

#Region " Constructors "
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The base class gets the runtime type of obj, so Load later decodes into that type rather
        ''' than into the declared Action type.
        ''' </summary>
        Public Sub New(obj As Object)
            MyBase.New(obj.GetType)
            Me.Json = JsonNet.Encode(obj)
            Me.Errors.Items.Clear()
        End Sub

#End Region

#Region " Properties "

        Public Property Json As String
        Public Property Data As String
        ''' <summary>
        ''' The CType cast throws InvalidCastException if the inner target is not an Action or a
        ''' subclass of it.
        ''' </summary>
        Private ReadOnly Property Action As Action
            Get
                Return CType(Me.InnerTarget, Action)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Decoding happens only while no target exists yet, so a second Load keeps in-memory edits
        ''' instead of reloading them from Json.
        ''' </summary>
        Public Overrides Sub Load()
            If Me.InnerTarget Is Nothing Then
                Me.InnerTarget = JsonNet.Decode(Me.Json, Me.GetTargetType)
                Me.ValidateAction()
                Me.CheckForErrors()
            End If
        End Sub

        ''' <summary>
        ''' Save and Commit do the same work: they run the same two checks and then overwrite Json
        ''' with the encoded target.
        ''' </summary>
        Public Overrides Sub Save()
            Me.ValidateAction()
            Me.CheckForErrors()
            Me.Json = JsonNet.Encode(Me.Target)
        End Sub

        Public Overrides Sub Commit()
            Me.ValidateAction()
            Me.CheckForErrors()
            Me.Json = JsonNet.Encode(Me.Target)
        End Sub

        Private Overloads Sub ValidateAction()

        End Sub

        Private Overloads Sub CheckForErrors()

        End Sub
#End Region

    End Class

End Namespace
