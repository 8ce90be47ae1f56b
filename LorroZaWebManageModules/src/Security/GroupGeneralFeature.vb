' Edits a group's name and description and shows its audit values read-only, copying data between
' the target group and these properties in Load and Save. The attribute conditions refer by name
' to methods below. IsBuiltIn locks the name and description. IsCreate hides the audit fields
' while a new group is being created.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Services.Security
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Namespace Security
    <ResourceAssignment(GetType(Features), "Group")>
    Public Class GroupGeneralFeature
        Inherits Feature(Of GroupUIO)

#Region " Constructors "
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
#End Region

#Region " Properties "
        <Order(1)>
        <Required>
        <Lock("IsBuiltIn", True)>
        <StringEditor(Max:=100)>
        <MapErrorCodes(4)>
        Public Property GroupName As String

        <Order(2)>
        <Lock("IsBuiltIn", True)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        ''' <summary>
        ''' Order numbering restarts at 1 for the audit fields, separate from the name and
        ''' description above.
        ''' </summary>
        <Order(1)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedBy As String

        <Order(2)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedDate As String

        <Order(3)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedBy As String

        <Order(4)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedDate As String
#End Region

#Region " Overrides "
        Public Overrides Sub Load()
            Me.GroupName = Me.Target.Name
            Me.Description = Me.Target.Description
            Me.CreatedBy = Me.Target.CreatedBy
            ' The dates become display strings through DateUtil. Save never writes the four audit
            ' values back, so they only show what was loaded.
            Me.CreatedDate = DateUtil.DateToString(Me.Target.CreatedDate)
            Me.ChangedBy = Me.Target.ChangedBy
            Me.ChangedDate = DateUtil.DateToString(Me.Target.ChangedDate)
        End Sub

        ''' <summary>
        ''' Only name and description reach the target. Locked built-in values are copied back
        ''' unchanged.
        ''' </summary>
        Public Overrides Sub Save()
            Me.Target.Name = Me.GroupName
            Me.Target.Description = Me.Description
        End Sub
#End Region

#Region " Methods "
        ''' <summary>
        ''' IsExistingGroup is the negation of IsCreate. Both read the arbiter's IsCreateRequired.
        ''' </summary>
        Public Function IsExistingGroup() As Boolean
            Return Not Me.Arbiter.IsCreateRequired
        End Function

        Public Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired
        End Function

        Public Function IsBuiltIn() As Boolean
            Return Me.Target.IsBuiltIn
        End Function
#End Region

    End Class
End Namespace
