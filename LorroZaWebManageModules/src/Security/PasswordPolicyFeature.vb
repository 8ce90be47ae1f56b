' Presents the five password minimums as integer editors over a PasswordPolicyUIO, the same type
' the arbiter fills. Load and Save map between the feature's longer names and the UIO's short
' ones, for example MinimumLength to MinLength.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace Security
    <ResourceAssignment(GetType(Features), "PasswordPolicy")>
    Public Class PasswordPolicyFeature
        Inherits Feature(Of PasswordPolicyUIO)

        ''' <summary>
        ''' Each minimum is checked only against 0 to 50 on its own. No check ties the counts to the
        ''' length, so length 8 with 5 lowercase and 5 uppercase passes here.
        ''' </summary>
        <Order(1), IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property MinimumLength As Integer
        <Order(2), IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property MinimumLowercase As Integer
        <Order(3), IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property MinimumUppercase As Integer
        <Order(4), IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property MinimumDigits As Integer
        <Order(5), IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property MinimumSpecial As Integer

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' A count of 0 loads and saves like any other value.
        ''' </summary>
        Public Overrides Sub Load()
            Me.MinimumDigits = Target.MinDigits
            Me.MinimumLength = Target.MinLength
            Me.MinimumLowercase = Target.MinLower
            Me.MinimumSpecial = Target.MinSpecial
            Me.MinimumUppercase = Target.MinUpper
        End Sub

        Public Overrides Sub Save()
            Target.MinDigits = Me.MinimumDigits
            Target.MinLength = Me.MinimumLength
            Target.MinLower = Me.MinimumLowercase
            Target.MinSpecial = Me.MinimumSpecial
            Target.MinUpper = Me.MinimumUppercase
        End Sub

    End Class

End Namespace
