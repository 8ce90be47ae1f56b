' Holds the directory sync settings as plain properties for editing; ActiveDirectoryArbiter fills
' them from the sync settings DTO and copies them back field by field.
Namespace Security
    Public Class ActiveDirectoryUIO

#Region " Properties "

        Public Property BaseDN As String
        Public Property ApproveNewGroupMembers As Boolean
        Public Property DomainName As String
        Public Property GroupDescriptionProperty As String
        Public Property GroupFilter As String
        Public Property GroupMemberProperty As String
        Public Property HostName As String
        ''' <summary>
        ''' Nullable, so a setting with no port carries over as Nothing in both directions.
        ''' </summary>
        Public Property HostPort As Integer?
        Public Property IgnoreNewGroupMembers As Boolean
        Public Property Password As String
        Public Property UserAccountNameProperty As String
        Public Property UserDescriptionProperty As String
        Public Property UserEmailProperty As String
        Public Property UserFilter As String
        Public Property UserFirstNameProperty As String
        Public Property UserLastNameProperty As String
        Public Property Username As String
        ''' <summary>
        ''' Corresponds to SyncUserAtLogin on the DTO.
        ''' </summary>
        Public Property UserSyncAtLogin As Boolean

#End Region

    End Class

End Namespace
