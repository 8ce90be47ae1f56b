' Collects the string keys of known settings as constants with dotted, lowercase names grouped by
' prefix (security, jobs, sys, web.ui); each can be passed as the id argument of the setting
' service calls.
Namespace Settings

    ''' <summary>
    ''' Represents available settings.
    ''' </summary>
    
    Public NotInheritable Class Setting

        Public Const AUTH_MODE As String = "security.authentication.mode"
        Public Const JOBS_DEFAULT_RUN_AS As String = "jobs.default.run.as"
        Public Const JOBS_ERROR_MESSAGE As String = "jobs.notification.error.message"
        Public Const JOBS_SUCCESS_MESSAGE As String = "jobs.notification.success.message"
        Public Const SYS_APPLICATION_NAME As String = "sys.application.name"
        Public Const SYS_APPLICATION_URL As String = "sys.application.url"
        Public Const SYS_APPLICATION_WORK_DIR As String = "sys.application.work.directory"
        Public Const WEB_UI_GLOBAL_SEARCH_ENTITY_TYPES As String = "web.ui.global.search.entity.type.filters"
        Public Const WEB_UI_HOME_MARKUP As String = "web.ui.form.home.markup"
        Public Const WEB_UI_HOME_URL As String = "web.ui.form.home.url"

        ''' <summary>
        ''' Private so the class cannot be instantiated; it only groups constants.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
