' Edits a tag's name and description and shows its audit fields read-only. Load copies all six
' values from the TagUIO target and formats the two nullable dates with DateToString. Save writes
' back only Description and Name. IsNewTag asks the arbiter whether creation is still pending and
' is the condition named by the audit properties' Ignore attributes. GetResultData hands back the
' target's Id under "id".
Imports LorroZa.Client
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.Resources


Namespace Tags
<ResourceResolvers.ResourceAssignment(GetType(Features), "Tag")>
Public Class TagGeneralFeature
    Inherits Feature(Of TagUIO)

#Region "Interface"

    <Order(1)>
    <StringEditor(Max:=50)>
    <Required>
    <MapErrorCodes(1)>
    Public Property Name As String

    <Order(2)>
    <TextAreaEditor(Max:=1000)>
    <MapErrorCodes(2)>
    Public Property Description As String

    ''' <summary>
    ''' Order restarts at 1 for this audit group. Each audit property carries Lock, and Save never
    ''' copies any of them back to Target.
    ''' </summary>
    <Order(1)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsNewTag", True)>
    Public Property CreatedBy As String

    <Order(2)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsNewTag", True)>
    Public Property CreatedDate As String

    <Order(3)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsNewTag", True)>
    Public Property ChangedBy As String

    <Order(4)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsNewTag", True)>
    Public Property ChangedDate As String

#End Region

    Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function GetResultData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"id", Target.Id}}
    End Function

    Public Overrides Sub Load()

        With Target
            ChangedBy = .ChangedBy
            ' Missing dates come back as empty strings instead of failing on the null value.
            ChangedDate = DateToString(.ChangedDate)
            CreatedBy = .CreatedBy
            CreatedDate = DateToString(.CreatedDate)
            Description = .Description
            Name = .Name
        End With

    End Sub

    Public Overrides Sub Save()

        With Target
            .Description = Description
            .Name = Name
        End With

    End Sub

    ''' <summary>
    ''' Uses the arbiter's IsCreateRequired, the same check that SystemVariableFeature names
    ''' directly in its attributes.
    ''' </summary>
    Public Function IsNewTag() As Boolean
        Return Arbiter.IsCreateRequired
    End Function

    Public Function DateToString(ByVal value As Date?, Optional format As String = Nothing) As String
        Dim r As String = ""

        If value.HasValue Then
            If Not format Is Nothing Then
                r = value.Value.ToString(format)
            Else
                r = value.Value.ToString()
            End If
        End If

        Return r
    End Function

End Class
End Namespace
