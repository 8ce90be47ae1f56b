' Plain holder for the three repository settings shared by RepositoryArbiter and
' RepositoryFeature.
Namespace Storage
Public Class RepositoryUIO
    Public Sub New()
    End Sub

    Public Property FilesPerContainer As Integer
    Public Property RecoveryAgeDays As Integer
    Public Property RootPath As String
End Class
End Namespace
