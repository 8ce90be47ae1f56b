' Base class for persistable entities that record who created and last changed them, and when.
' Implementing IAuditInfo lets AuditEngine's pre-insert, pre-update and pre-delete listeners fill
' these four values automatically, while SetCreated and SetChanged let subclasses stamp the same
' values themselves. Setters are Protected Friend, so only subclasses and code in this assembly
' can assign them.
Imports NHibernate.Type
Imports Sydatra.Core.Security

Namespace Internals
   Public MustInherit Class AuditInfoBase(Of T As PersistableBase(Of T, IDT), IDT)
      Inherits PersistableBase(Of T, IDT)
      Implements IAuditInfo

#Region " Fields "

      Private _changedBy As String
      ''' <summary>
      ''' Nullable, so an entity that has not yet been stamped holds Nothing rather than a default
      ''' date.
      ''' </summary>
      Private _changedDate As DateTime?
      Private _createdBy As String
      Private _createdDate As DateTime?

#End Region

#Region " Properties "

      Public Overridable Property ChangedBy As String Implements IAuditInfo.ChangedBy
         Get
            Return _changedBy
         End Get
         Protected Friend Set(value As String)
            _changedBy = value
         End Set
      End Property

      Public Overridable Property ChangedDate As DateTime? Implements IAuditInfo.ChangedDate
         Get
            Return _changedDate
         End Get
         Protected Friend Set(value As DateTime?)
            _changedDate = value
         End Set
      End Property

      Public Overridable Property CreatedBy As String Implements IAuditInfo.CreatedBy
         Get
            Return _createdBy
         End Get
         Protected Friend Set(value As String)
            _createdBy = value
         End Set
      End Property

      Public Overridable Property CreatedDate As DateTime? Implements IAuditInfo.CreatedDate
         Get
            Return _createdDate
         End Get
         Protected Friend Set(value As DateTime?)
            _createdDate = value
         End Set
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Uses local time through DateTime.Now, as the listener does.
      ''' </summary>
      Protected Overridable Sub SetCreated()
         CreatedBy = UserInfo.GetCurrentUserName
         CreatedDate = DateTime.Now
      End Sub

      Protected Overridable Sub SetChanged()
         ChangedBy = UserInfo.GetCurrentUserName
         ChangedDate = DateTime.Now
      End Sub

#End Region

   End Class
End Namespace
