' Creates a new file entity under a parent entity and runs the child block with that file as
' target. Execute resolves, in order, the parent, a document folder of the parent's entity type,
' the document type and the work-file path. It then adds the file through FileRepository, flushes
' the session and pushes the new file as target. Each of name, type, folder and parent is either a
' fixed attribute read at parse time or a term evaluated on each run, and the Get helpers choose
' the term when present.
Imports Sydatra
Imports Sydatra.Data.Entities
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Explorer

Namespace Actions
    '''<summary>Executes a block of commands with a parent document, setting the target to the new document.</summary>
    ''' <remarks>This action is now DEPRECATED. Use 'file-repo' with parameter 'mode' set to 'new' instead.</remarks>
    Friend NotInheritable Class NewDocument
        Inherits ActionBase

#Region " Terms "
        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("new-document", 0, 4, 0, Integer.MaxValue)
                Me.RegisterStringTerm("name")
                Me.RegisterStringTerm("type")
                Me.RegisterStringTerm("folder")
                Me.RegisterLocalTerm("parent", Nothing)
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New NewDocument(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term
        Private ReadOnly Folder As String
        Private ReadOnly FolderTerm As Term
        Private ReadOnly Type As String
        Private ReadOnly TypeTerm As Term
        Private ReadOnly ParentTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.NameTerm = node.GetTerm("name", False)
            Me.TypeTerm = node.GetTerm("type", False)
            Me.FolderTerm = node.GetTerm("folder", False)
            Me.ParentTerm = node.GetTerm("parent", False)
            ' Fixed values are read only when the matching term is absent. "type" defaults to
            ' Nothing, so a missing attribute falls back to the folder and type defaults; "folder"
            ' is read without a default.
            If Me.NameTerm Is Nothing Then Me.Name = node.GetName()
            If Me.TypeTerm Is Nothing Then Me.Type = node.GetString("type", Nothing)
            If Me.FolderTerm Is Nothing Then Me.Folder = node.GetString("folder")
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim parent As EntityBase = Me.GetParent(etx)
            Dim targetFolder As ExplorerFolder = Me.GetFolder(ctx, parent.Type)
            Dim doctype As DocumentType = Me.GetDocumentType(ctx, parent.Type, targetFolder)
            Dim path As String = Me.GetFilePath(ctx)
            Dim repo As FileRepository = FileRepository.Load()
            Dim etyp As EntityType = File.GetEntityType()
            ' The file's display name is "New " followed by the file entity type's name; the path
            ' from GetFilePath is passed separately.
            Dim edoc As File = repo.AddFile(String.Format("New {0}", etyp.Name), parent, targetFolder, doctype, path)
            Sydatra.Data.CurrentSession.Flush()
            etx.PushTarget(edoc.Id, 0)
            Dim ctrl As Control
            Try
                ctrl = ctx.ExecuteBlock(Me.Node)
            Finally
                etx.DAL.Flush(edoc.Id)
                etx.PopTarget()
            End Try
            Return ctrl
        End Function

        Private Function GetDocumentType(ByVal ctx As Sydatra.Rules.Context, ByVal entType As EntityType, ByVal targetFolder As ExplorerFolder) As DocumentType
            Dim id As String = Me.GetDocumentTypeID(ctx)
            ' With no type id, the fallback order is the folder form's DefaultDocType, then the
            ' parent entity type's DefaultDocType, then DocumentType.LoadDefault().
            If String.IsNullOrWhiteSpace(id) Then
                Return If(CType(targetFolder.Form, FileFolderForm).DefaultDocType, If(entType.DefaultDocType, DocumentType.LoadDefault()))
            Else
                Dim docType As DocumentType = ElementWithCustomId(Of DocumentType, Integer).Load(id)
                If docType Is Nothing Then Throw New Sydatra.Rules.RuleException(Me.Node, "Document Type not found: {0}", id)
                Return docType
            End If
        End Function

        Private Function GetDocumentTypeID(ByVal ctx As Sydatra.Rules.Context) As String
            If Me.TypeTerm Is Nothing Then Return Me.Type
            ' A type term that evaluates blank is an error; only an absent term allows the
            ' fallback to the defaults.
            If String.IsNullOrWhiteSpace(Me.TypeTerm.GetString(ctx)) Then Throw New Sydatra.Rules.RuleException(Me.TypeTerm.Node, "Type sub-term must have a value.")
            Return Me.TypeTerm.GetString(ctx)
        End Function

        Private Function GetFilePath(ByVal ctx As Sydatra.Rules.Context) As String
            Return Rules.Terms.WorkFilePath.GetFilePath(ctx, Me.Node, Me.Name, Me.NameTerm)
        End Function

        Private Function GetFolder(ByVal ctx As Sydatra.Rules.Context, ByVal entType As EntityType) As ExplorerFolder
            Dim id As String = GetFolderID(ctx)
            Dim errNode As TreeNode = If(Me.FolderTerm Is Nothing, Me.Node, Me.FolderTerm.Node)
            ' Folders are looked up by the parent entity type's custom id plus the folder id, and
            ' errors show both as type:folder. Errors point at the folder term's node when one
            ' exists.
            Dim targetFolder As ExplorerFolder = ExplorerFolder.Load(entType.CustomId, id)
            If targetFolder Is Nothing Then Throw New Sydatra.Rules.RuleException(errNode, "Folder not found: {0}:{1}", entType.CustomId, id)
            ' GetDocumentType casts targetFolder.Form to FileFolderForm without a check, and
            ' relies on this test.
            If Not TypeOf targetFolder.Form Is FileFolderForm Then Throw New Sydatra.Rules.RuleException(errNode, "Must be a Document Folder: {0}:{1}", entType.CustomId, id)
            Return targetFolder
        End Function

        Private Function GetFolderID(ByVal ctx As Sydatra.Rules.Context) As String
            If Me.FolderTerm Is Nothing Then Return Me.Folder
            Dim id As String = Me.FolderTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(id) Then Throw New Sydatra.Rules.RuleException(Me.FolderTerm.Node, "Folder sub-term must have a value.")
            Return id
        End Function

        Private Function GetParent(ByVal etx As EntityContext) As EntityBase
            ' Without a parent term, the context's current entity is the parent.
            If Me.ParentTerm Is Nothing Then Return etx.GetEntity(Me.Node, False)
            Dim entId As Integer? = Me.ParentTerm.GetInteger(etx)
            ' A parent term must yield an entity id that exists; a missing value or an unknown id
            ' raises a rule error at the term's node.
            If Not entId.HasValue Then Throw New Sydatra.Rules.RuleException(Me.ParentTerm.Node, "Parent sub-term must have a value.")
            Dim entity As EntityBase = etx.GetEntity(entId.Value)
            If entity Is Nothing Then Throw New Sydatra.Rules.RuleException(Me.ParentTerm.Node, "Parent not found: {0}", entId)
            Return entity
        End Function

#End Region

    End Class

End Namespace
