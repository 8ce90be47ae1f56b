' Audited link entity with an integer Id that joins one parent to one child, used as the value
' type of MapCollection. The constructor sets both ends, and only subclasses can change them
' afterwards; the parameterless constructor leaves them unset.
Namespace Internals
   Public MustInherit Class MapCollectionItem(Of RT As AuditInfoBase(Of RT, Integer), PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
      Inherits AuditInfoBase(Of RT, Integer)

#Region " Properties "

      Private _parent As PT
      Private _child As CT

      Public Overridable Property Parent As PT
         Get
            Return _parent
         End Get
         Protected Set(value As PT)
            _parent = value
         End Set
      End Property

      Public Overridable Property Child As CT
         Get
            Return _child
         End Get
         Protected Set(value As CT)
            _child = value
         End Set
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
      End Sub

      Protected Sub New(parent As PT, child As CT)
         MyBase.New
         Me.Parent = parent
         Me.Child = child
      End Sub

#End Region

   End Class
End Namespace
