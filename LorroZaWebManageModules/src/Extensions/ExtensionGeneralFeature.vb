' Edits an extension's general settings: Load copies Id, Name, CustomID, DatabaseName and
' Description from the target into the editable properties, and Save writes all five back. The
' attributes set each property's order, editor, length limit and mapped error codes. Two Ignore
' attributes on Id name IsNotSysAdmin and IsCreating by string, so renaming those methods means
' updating the strings too.
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Extensions

    <ResourceAssignment(GetType(Features), "Extension")>
    Public Class ExtensionGeneralFeature
        Inherits Feature(Of ExtensionUIO)

        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1)>
        <Lock()>
        <Ignore("IsNotSysAdmin", True)>
        <Ignore("IsCreating", True)>
        <IntegerEditor()>
        Public Property Id As Integer
        <Order(2)>
        <MapErrorCodes(9)>
        <Required()>
        <StringEditor(Max:=50)>
        Public Property Name As String
        <Order(3)>
        <CustomId()>
        <StringEditor(Max:=50)>
        <MapErrorCodes(1, 5)>
        Public Property CustomID As String

        <Order(4)>
        <MapErrorCodes(2, 6)>
        <StringEditor(Max:=128)>
        Public Property DatabaseName As String

        <Order(5)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        Public Overrides Sub Load()
            Me.CustomID = Target.CustomID
            Me.DatabaseName = Target.DatabaseName
            Me.Description = Target.Description
            Me.Id = Target.Id
            Me.Name = Target.Name
        End Sub

        Public Overrides Sub Save()
            Target.CustomID = Me.CustomID
            Target.DatabaseName = Me.DatabaseName
            Target.Description = Me.Description
            Target.ID = Me.Id
            Target.Name = Me.Name
        End Sub


        ''' <summary>
        ''' True when the current user's roles do not contain the exact name System Administrators;
        ''' any other role list counts as not an administrator.
        ''' </summary>
        Public Function IsNotSysAdmin() As Boolean
            Return Not Client.Shared.ClientEnvironment.User.Roles.Contains("System Administrators")
        End Function

        ''' <summary>
        ''' Mirrors the arbiter's create flag, so the Id rule that names this method follows whether
        ''' a new extension is being made.
        ''' </summary>
        Public Function IsCreating() As Boolean

            Return Context.Arbiter.IsCreateRequired

        End Function

    End Class

End Namespace
