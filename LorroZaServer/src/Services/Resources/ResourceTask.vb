' Base for the resource service tasks. It holds the path separator, the progress-log interval, the
' cached duplicate answers and the exceptions that move tasks use to stop early.
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Services.Resources

Namespace Services.Resources
    Friend MustInherit Class ResourceTask
        Inherits ServiceTask

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Common Variables "

        Protected Const PATH_SEP As String = "/"
        Protected Const PATH_SEP_CHAR As Char = "/"c
        Protected Const LOG_ELAPSED_MS As Integer = 1250

#End Region

#Region " Configure Task "

        ''' <summary>
        ''' Null until a user reply sets "repeat"; after that, the answer is reused for every later
        ''' clash in the same task.
        ''' </summary>
        Protected DuplicateFileAction As TaskReply.FileAction?
        Protected DuplicateFolderAction As TaskReply.FolderAction?

        Protected Overrides ReadOnly Property TaskType As System.Type
            Get
                ' Every subclass reports ResourceTask as its type.
                Return GetType(ResourceTask)
            End Get
        End Property

#End Region

#Region " Common Exceptions "

        Protected NotInheritable Class CancelException
            Inherits Exception
        End Class

        Protected NotInheritable Class TimeoutException
            Inherits Exception
        End Class

#End Region

    End Class
End Namespace
