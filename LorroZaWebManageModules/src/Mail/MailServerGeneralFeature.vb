' Edits a mail server's connection, login and sender settings, held by a MailServerUIO target,
' through editors declared by attributes on each property. Load copies the target's values into
' the properties for display. Save copies the edited values back. Order numbers restart at 1 in
' each group (server, authentication, email), so an Order value is only unique within its group.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace Mail
    <ResourceAssignment(GetType(Features), "MailServer")>
    Public Class MailServerGeneralFeature
        Inherits Feature(Of MailServerUIO)

        'server
        <Order(1), Required, StringEditor()>
        Public Property Server As String
        ''' <summary>
        ''' The range 1 to 65535 covers every valid TCP port number.
        ''' </summary>
        <Order(2), Required, IntegerEditor(MinValue:=1, MaxValue:=65535)>
        Public Property Port As Integer
        <Order(3), BooleanEditor()> _
        Public Property UseSSL As Boolean
        ''' <summary>
        ''' Must lie between 10 and 900 inclusive.
        ''' </summary>
        <Order(4), Required, IntegerEditor(MinValue:=10, MaxValue:=900)> _
        Public Property Timeout As Integer
        'authentication
        <Order(1), StringEditor()>
        Public Property Username As String
        <Order(2), PasswordEditor()> _
        Public Property Password As String
        'email
        <Order(1), Required, EmailAddress(AllowDisplayName:=True), StringEditor()>
        Public Property From As String
        <Order(2), EmailAddress(AllowDisplayName:=True), StringEditor()>
        Public Property ReplyTo As String
        ''' <summary>
        ''' At least 1 and at most 1000.
        ''' </summary>
        <Order(3), Required, IntegerEditor(MinValue:=1, MaxValue:=1000)>
        Public Property MaxRecipients As Integer

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Password is not read from the target, so its editor always starts empty.
        ''' </summary>
        Public Overrides Sub Load()
            Me.From = Target.From
            Me.Port = Target.Port
            Me.ReplyTo = Target.ReplyTo
            Me.Server = Target.Server
            Me.Timeout = Target.Timeout
            Me.MaxRecipients = Target.MaxRecipients
            Me.Username = Target.Username
            Me.UseSSL = Target.UseSSL
        End Sub

        ''' <summary>
        ''' Password is written even though Load never filled it, so whatever the property holds at
        ''' save time, blank included, replaces the target's password.
        ''' </summary>
        Public Overrides Sub Save()
            Target.From = Me.From
            Target.Password = Me.Password
            Target.Port = Me.Port
            Target.ReplyTo = Me.ReplyTo
            Target.Server = Me.Server
            Target.Timeout = Me.Timeout
            Target.MaxRecipients = Me.MaxRecipients
            Target.Username = Me.Username
            Target.UseSSL = Me.UseSSL
        End Sub
        
    End Class

End Namespace
