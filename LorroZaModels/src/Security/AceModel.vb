Imports Newtonsoft.Json
Imports LorroZa.Core

Namespace Security

    ''' <summary>
    ''' The model for an ACE comprised of user or role information and its assigned allow and deny 
    ''' permissions.
    ''' </summary>
    Public Class AceModel
        Inherits Privilege

        Sub New()
            MyBase.New()
        End Sub

        Sub New(ByVal id As Integer, _
                ByVal name As String, _
                ByVal allow As Integer, _
                ByVal deny As Integer, _
                Optional inheritiedPrivilege As Privilege = Nothing)
            Me.id = id
            Me.name = name
            Me.allow = allow
            Me.deny = deny
            ' The inherited privilege is optional. When it is omitted, the "inherits" entry in
            ' ToDictionary is Nothing.
            Me.inherited = inheritiedPrivilege
        End Sub

        ''' <summary>
        ''' The unique identifier of the ACE.  The ID is derived from the underlying user's GUID or 
        ''' the role's ID.
        ''' </summary>
        Public Property id As Integer

        ''' <summary>
        ''' The display name of the ACE.  For a user ACE, this is the user's "last name, first name".  
        ''' For a role ACE, this is the role's name.  
        ''' </summary>
        Public Property name As String

        ''' <summary>
        ''' An object containing the allow and deny permissions that the ACE inherited from its 
        ''' parents in the virtual file system tree.
        ''' </summary>
        Public Property inherited As Privilege

        ''' <summary>
        ''' Starts from the base privilege entries and adds id, name and "inherits". Dictionary.Add
        ''' throws if the base dictionary already holds one of these keys.
        ''' </summary>
        Public Overrides Function ToDictionary() As Dictionary(Of String, Object)
            Dim dict As Dictionary(Of String, Object) = MyBase.ToDictionary()
            dict.Add("id", id)
            dict.Add("name", name)
            ' The key is "inherits", not the property name "inherited". Consumers of this
            ' dictionary read it under that name, and the value is Nothing when no inherited
            ' privilege was given.
            dict.Add("inherits", inherited)
            Return dict
        End Function
    End Class

End Namespace
