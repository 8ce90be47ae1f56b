' Stage node that takes every field from ProcessNodeUIO and adds none.
Namespace Process
    Public Class ProcessStageUIO
        Inherits ProcessNodeUIO
    End Class
End Namespace
