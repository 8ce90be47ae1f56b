Imports Sydatra.Data
Imports Sydatra.Data.Audit

''' <summary>
''' Provides properties affecting the database.
''' </summary>
Public NotInheritable Class Database
    ''' <summary>
    ''' A fixed name. GetName instead returns the name on the live connection.
    ''' </summary>
    Public Const DATABASE_NAME As String = "VISIV"

    ''' <summary>
    ''' Settings key read by GetVersion. Its value must parse as a Version.
    ''' </summary>
    Public Const DATABASE_VERSION As String = "database.version"

    Private Const IS_AUDIT_ENABLED As String = "sys.audit.enabled"

    ''' <summary>
    ''' Cached after the first successful GetName call and shared across threads under Lock.
    ''' </summary>
    Private Shared DatabaseName As String
    Private Shared ReadOnly Lock As New Object

    Private Sub New()
        ' Cannot create instance.
    End Sub

    ''' <summary>
    ''' Determines if the database version is checked.
    ''' </summary>
    Public Shared Function CheckVersion() As Boolean
        ' Defaults to true.
        Return Sydatra.Core.Internals.AppSettings.GetBoolean("Database.Version.Check", True)
    End Function

    ''' <summary>
    ''' Get the name of the database as set on the internal connection.
    ''' </summary>
    Public Shared Function [GetName]() As String
        ' Check without creating the session factory.
        SyncLock Lock
            ' The name is fetched only once per process. Later connection changes are not
            ' picked up.
            If DatabaseName Is Nothing Then
                Using New CoreSession
                    DatabaseName = SessionManager.GetCurrentSession().Connection.Database
                End Using
            End If
            Return DatabaseName
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the database version number.
    ''' </summary>
    ''' <returns>The database version number.</returns>
    Public Shared Function GetVersion() As Version
        ' Throws when the setting is missing or not in the "major.minor[.build[.revision]]"
        ' form.
        Return New Version(Settings.SystemSetting.GetStringValue(DATABASE_VERSION))
    End Function

    ''' <summary>
    ''' Initializes audit-related application settings.
    ''' </summary>
    Public Shared Sub InitAudit()
        ' Read once at this call. A later change to the setting takes effect only when
        ' InitAudit runs again.
        AuditEngine.IsEnabled = Settings.SystemSetting.GetBooleanValue(IS_AUDIT_ENABLED)
    End Sub

End Class
