Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

Namespace Files

   ''' <summary>
   ''' A document type has its own canvas and a set of linked entity types. Exactly one of them is
   ''' meant to be the default.
   ''' </summary>
   <Auditable()> Public Class DocumentType
      Inherits ElementWithCustomId(Of DocumentType, Integer)

      ''' <summary>
      ''' Guards InitDefault so the check for the default and its creation happen as one step.
      ''' </summary>
      Private Shared ReadOnly Lock As New Object()

      ''' <summary>Raised before a document type is deleted.</summary>
      Public Shared Event PreDelete(docType As DocumentType)

      <Auditable("CanvasID")>
      Public Overridable Property Canvas As LorroZa.Core.Canvas.CanvasDocument

      Private _category As String
      <Auditable()>
      Public Overridable Property Category As String
         Get
            ' A blank category is stored and returned as Nothing, so whitespace never counts as a
            ' category.
            Return If(String.IsNullOrWhiteSpace(_category), Nothing, _category)
         End Get
         Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
               _category = Nothing
            Else
               _category = value
            End If
         End Set
      End Property

      <Auditable("name")>
      Public Overrides Property Name() As String
         Get
            Return MyBase.Name
         End Get
         Set(ByVal value As String)
            ' Whitespace-only names are rejected as well as Nothing.
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentNullException("Name")
            MyBase.Name = value
         End Set
      End Property

#Region " Links "

      ''' <summary>
      ''' The collection is created with this instance as its parent, so every link it adds points
      ''' back here.
      ''' </summary>
      Private _links As New DocumentTypeLinkCollection(Me)
      Public Overridable Property Links As DocumentTypeLinkCollection
         Get
            Return _links
         End Get
         Protected Set(value As DocumentTypeLinkCollection)
            _links = value
         End Set
      End Property

#End Region

      <Auditable()>
      Public Overridable Property IsAssignable As Boolean

      <Auditable()> _
      Public Overridable Property IsDefault As Boolean

#Region " Constructors "

      Protected Sub New()
         MyBase.New()
      End Sub

      ''' <summary>
      ''' Each new document type gets its own canvas, which Delete destroys.
      ''' </summary>
      Public Sub New(name As String, Optional desc As String = Nothing)
         MyBase.New(name, desc)

         ' Create a new canvas for the document.
         Me.Canvas = New Canvas.CanvasDocument(Services.Canvas.CanvasType.DocType, True)
      End Sub

      Public Overrides Sub Delete()
         ' Unsaved types (Id 0) and the default type are never deleted; the call just returns.
         If Me.Id = 0 OrElse Me.IsDefault Then Return

         ' PreDelete is raised while the type is still whole. The two queries then repoint the
         ' entity types and folders that use this Id, all before the base delete removes the row.
         RaiseEvent PreDelete(Me)
         Me.UpdateEntityTypes()
         Me.UpdateFileFolders()

         ' Destroy the canvas this document is assigned.
         Me.Canvas.Destroy()

         MyBase.Delete()
      End Sub

#End Region

      ''' <summary>
      ''' Counts the files that use this document type, via a named query keyed on its Id.
      ''' </summary>
      Public Overridable Function FileCount() As Long
         Return PersistableBase(Of DocumentType, Integer) _
                   .GetQuery("DocumentType.FileCount") _
                   .SetInt32("id", Me.Id) _
                   .Count()
      End Function

      ''' <summary>Retrieves the default document type; creates one if it does not exist.</summary>
      ''' <returns>The default document type.</returns>
      Public Shared Function InitDefault() As DocumentType
         SyncLock Lock
            Dim docType = LoadDefault()
            If docType Is Nothing Then
               ' The created default is both default and assignable. Because IsDefault is set,
               ' Delete will never remove it.
               docType = New DocumentType("Default", "Default Document Type")
               docType.IsDefault = True
               docType.IsAssignable = True
               docType.Persist()
            End If
            Return docType
         End SyncLock
      End Function

      ''' <summary>Retrieves the default document type; returns Nothing if it does not exist.</summary>
      ''' <returns>The default document type or Nothing if it does not exist.</returns>
      Public Shared Function LoadDefault() As DocumentType
         Return PersistableBase(Of DocumentType, Integer).GetQuery("DocumentType.LoadDefault").[Result](Of DocumentType)()
      End Function

#Region " Support Functions "

      Private Sub UpdateEntityTypes()
         ' Update the document type of any entity type.
         PersistableBase(Of DocumentType, Integer).GetQuery("DocumentType.UpdateEntityTypes").
            SetInt32("id", Me.Id).
            Execute()
      End Sub

      Private Sub UpdateFileFolders()
         ' Update the document type of any folder belonging to this document type.
         PersistableBase(Of DocumentType, Integer).GetQuery("DocumentType.UpdateFileFolders").
            SetInt32("id", Me.Id).
            Execute()
      End Sub

#End Region

   End Class

End Namespace
