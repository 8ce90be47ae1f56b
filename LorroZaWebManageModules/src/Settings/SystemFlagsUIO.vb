Namespace Settings

    ''' <summary>
    ''' Represents the SystemFlags UIO object.
    ''' </summary>
    Public NotInheritable Class SystemFlagsUIO

        ''' <summary>
        ''' Gets or sets the CustomForm flag.
        ''' </summary>
        Public Property CustomForm As Boolean

        ''' <summary>
        ''' Gets or sets the HtmlTemplateForm flag.
        ''' </summary>
        Public Property HtmlTemplateForm As Boolean

        ''' <summary>
        ''' gets or sets the ProcessKeyHiddenFolders flag.
        ''' </summary>
        Public Property ProcessKeyHiddenFolders As Boolean
    End Class
End Namespace
