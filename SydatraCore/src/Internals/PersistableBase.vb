' Root of the entity hierarchy, providing the Id, identity-based equality and thin wrappers over
' CurrentSession for loading, persisting and deleting. An entity counts as transient while its Id
' equals the default of IDT, for example 0 for Integer.
Imports NHibernate

Namespace Internals
   Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, IDT), IDT)
      Implements IPersistable(Of IDT)

#Region " Fields "

      Private _id As IDT
      Private _hash As Integer?

#End Region

#Region " Properties "

      Public Overridable Property Id As IDT Implements IPersistable(Of IDT).Id
         Get
            Return _id
         End Get
         Protected Set(value As IDT)
            _id = value
         End Set
      End Property

      ''' <summary>
      ''' Private interface member that lets AuditEngine pass a referenced entity's key without
      ''' knowing IDT.
      ''' </summary>
      Private ReadOnly Property ObjectId As Object Implements IPersistableObject.ObjectId
         Get
            Return Id
         End Get
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
      End Sub

#End Region

#Region " Methods "

      Public Overridable Sub Delete()
         CurrentSession.Delete(Me)
      End Sub

      Public Overrides Function Equals(obj As Object) As Boolean
         If obj Is Nothing Then Return False

         Dim persistable As T = TryCast(obj, T)
         If persistable Is Nothing Then Return False

         ' Two unsaved objects are equal only if they are the same instance. Otherwise equality is
         ' by Id, so a saved and an unsaved object differ because their Ids differ.
         If Me.IsTransient AndAlso persistable.IsTransient() Then Return ReferenceEquals(Me, persistable)
         Return Object.Equals(Me.Id, persistable.Id)
      End Function

      ''' <summary>
      ''' A hash taken while transient is cached for the object's lifetime, so it stays stable in
      ''' hashed collections after saving assigns an Id. Objects first hashed after saving use the
      ''' Id's hash.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
         If _hash.HasValue Then Return _hash.Value
         If Me.IsTransient() Then
            _hash = MyBase.GetHashCode
            Return _hash.Value
         End If
         Return Id.GetHashCode
      End Function

      Protected Overridable Function IsTransient() As Boolean
         Return Object.Equals(Id, CType(Nothing, IDT))
      End Function

      Public Shared Function Load(id As IDT) As T
         Return CurrentSession.Load(Of T)(id)
      End Function

      Public Overridable Sub Persist()
         CurrentSession.Persist(Me)
      End Sub

      Public Overrides Function ToString() As String
         If IsTransient() Then
            Return String.Format("{0} [transient]", GetType(T).Name)
         Else
            Return String.Format("{0} [{1}]", GetType(T).Name, Id)
         End If
      End Function

#End Region

   End Class
End Namespace
