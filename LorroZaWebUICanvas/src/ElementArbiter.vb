' Arbiter that keeps an element as JSON and round-trips it through the element service. Load
' decodes the JSON into the target type only when nothing is held yet, while Save and Commit
' encode back to JSON afterwards. Each path first maps the element to an ElementDTO, sends it for
' validation, replaces the held element with the mapped response, then copies the element's Errors
' into the arbiter's error list.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets

Public Class ElementArbiter
    Inherits Arbiter

    Private _elementService As IElementService = New ElementServiceClient
    Public Sub New()
        ' For Serialization
    End Sub

    Public Sub New(obj As Object)
        MyBase.New(obj.GetType)
        Json = Serialization.JsonNet.Encode(obj)
        ' Starts with no errors; validation first runs on Load, Save or Commit.
        Errors.Items.Clear()
    End Sub

    Public Property Json As String
    Public Property Data As String

    Private ReadOnly Property Element As Element
        Get
            Return DirectCast(InnerTarget, Element)
        End Get
    End Property

    Public Overrides Sub Load()
        If InnerTarget Is Nothing Then
            ' Decoded only when nothing is held, so repeated Load calls keep in-memory edits.
            InnerTarget = Serialization.JsonNet.Decode(Json, GetTargetType)
            ValidateElement()
            CheckForErrors()
        End If
    End Sub

    Public Overrides Sub Save()
        ValidateElement()
        CheckForErrors()
        Json = Serialization.JsonNet.Encode(Target)
    End Sub

    Public Overrides Sub Commit()
        ValidateElement()
        CheckForErrors()
        Json = Serialization.JsonNet.Encode(Target)
    End Sub

    Private Sub ValidateElement()
        Dim src = AutoMapper.Mapper.Map(Of ElementDTO)(Element)
        Dim response = _elementService.ValidateElement(src)
        ' On a service error, Throw is called before InnerTarget is replaced.
        If response.HasError Then RuleViolationManager.Throw(response.Error)
        ' AutoMapper builds a new object here, so references to the previous element instance go
        ' stale.
        InnerTarget = AutoMapper.Mapper.Map(Of Element)(response.Data)
    End Sub

    Private Sub CheckForErrors()
        ' Cleared first so errors from earlier validations do not linger.
        Errors.Items.Clear()
        For Each e In Me.Element.Errors
            Errors.AddError(e.Code, e.Message)
        Next
    End Sub
End Class
