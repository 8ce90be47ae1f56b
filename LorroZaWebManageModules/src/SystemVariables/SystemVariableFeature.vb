' Edits a system variable by copying values between a SystemVariableUIO target and editor-bound
' properties. Load fills every property from Target and turns the nullable created and changed
' dates into strings. Save writes back only Name, Description, Type and Value, so the four audit
' properties are display-only. SetInitializationData registers the list of variable types under
' the key "variableType", which is the key the Type property's ListEditor attribute names.
Imports LorroZa.Client
Imports LorroZa.Services.Variables
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.Resources

Namespace SystemVariables
''' <summary>
''' The feature responsible for editing a system variable.
''' </summary>
<LorroZa.Web.UI.FeatureSets.ResourceResolvers.ResourceAssignment(GetType(Features), "SystemVariable")>
Public Class SystemVariableFeature

    Inherits UI.FeatureSets.Feature(Of SystemVariableUIO)

    ''' <summary>
    ''' The choices for Type come from the list stored under "variableType" in
    ''' SetInitializationData, and its Lock attribute is tied to the IsCreateRequired condition.
    ''' </summary>
    <Order(1)>
    <ListEditor("variableType")>
    <[Lock]("IsCreateRequired", False)>
    Public Property Type As VariableType

    <Order(2)>
    <StringEditor(Max:=50)>
    <Required>
    <MapErrorCodes(1)>
    Public Property Name As String

    <Order(3)>
    <StringEditor>
    <Required>
    <MapErrorCodes(3)>
    Public Property Value As String

    <Order(4)>
    <TextAreaEditor(Max:=1000)>
    <MapErrorCodes(2)>
    Public Property Description As String

    ''' <summary>
    ''' Order restarts at 1 for the four audit properties. They carry Lock and an Ignore on
    ''' IsCreateRequired True, and Save never copies them back to Target.
    ''' </summary>
    <Order(1)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsCreateRequired", True)>
    Public Property CreatedBy As String

    <Order(2)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsCreateRequired", True)>
    Public Property CreatedDate As String

    <Order(3)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsCreateRequired", True)>
    Public Property ChangedBy As String

    <Order(4)>
    <StringEditor>
    <Lock>
    <[Ignore]("IsCreateRequired", True)>
    Public Property ChangedDate As String

    Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Sub Load()
        Name = Target.Name
        Description = Target.Description
        Type = Target.Type
        Value = Target.Value
        CreatedBy = Target.CreatedBy
        ' An unset date becomes an empty string rather than a default Date.
        CreatedDate = DateToString(Target.CreatedDate)
        ChangedBy = Target.ChangedBy
        ChangedDate = DateToString(Target.ChangedDate)
    End Sub

    Public Overrides Sub Save()
        Target.Name = Name
        Target.Description = Description
        Target.Type = Type
        Target.Value = Value
    End Sub

    ''' <summary>
    ''' The base runs first and then the type list is added. Dictionary.Add throws if "variableType"
    ''' is already present, so the key must not be added anywhere else.
    ''' </summary>
    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))

        MyBase.SetInitializationData(data)

        ' The display labels differ from the enum names: "Date" maps to VariableType.DateTime and
        ' "Number" maps to VariableType.Decimal.
        Dim list As New EditorList
        list.Add(New EditorListItem("Boolean", VariableType.Boolean))
        list.Add(New EditorListItem("Date", VariableType.DateTime))
        list.Add(New EditorListItem("Number", VariableType.Decimal))
        list.Add(New EditorListItem("String", VariableType.String))

        data.Add("variableType", list)

    End Sub

    ''' <summary>
    ''' Returns "" when value is Nothing. Otherwise it uses format when one is given, or else
    ''' Date.ToString's default culture-dependent form; for example, format "yyyy-MM-dd" gives a
    ''' ten-character date.
    ''' </summary>
    Private Function DateToString(ByVal value As Date?, Optional format As String = Nothing) As String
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
