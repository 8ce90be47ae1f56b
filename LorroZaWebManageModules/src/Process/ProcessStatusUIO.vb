' Status node that takes every field from ProcessNodeUIO and adds none.
Namespace Process
    Public Class ProcessStatusUIO
        Inherits ProcessNodeUIO
    End Class
End Namespace
