' Returns the icon of the folder holding the file that the context resolves for the node. The base
' EntityContext.GetFile(node) returns Nothing, so this term yields a value only in a context that
' overrides it.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library


    '''<summary>
    '''This term gets the icon of the file's folder
    '''</summary>
    Friend NotInheritable Class FileFolderIconTerm
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            Dim file As Files.File = CType(ctx, EntityContext).GetFile(Node)

            ' Either a missing file or a file without a folder gives Nothing instead of an
            ' exception.
            If file Is Nothing Then Return Nothing

            If file.Folder Is Nothing Then Return Nothing

            Return file.Folder.Icon
        End Function

        '''<summary>
        '''Factory for FileFolderIconTerm
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("file-folder-icon", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New FileFolderIconTerm(node)
            End Function

        End Class

    End Class

End Namespace
