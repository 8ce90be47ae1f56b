#Region "Imports"

Imports Sydatra.Core.Security
Imports Sydatra.Data.Audit

#End Region

Namespace Entities
    ''' <summary>
    ''' Represents the base implementation for a <see cref="IPersistableObject" /> data entity 
    ''' that provides additional audit details about the entity, including who created it, 
    ''' when it was created, who changed it and when it was changed.
    ''' </summary>
    ''' <typeparam name="T">
    ''' The concrete type for this class. Used to ensure that subclasses are of the same type.
    ''' </typeparam>
    ''' <typeparam name="IDT">The identifier type.</typeparam>
    Public MustInherit Class AuditInfoBase(Of T As PersistableBase(Of T, IDT), IDT)
        Inherits PersistableBase(Of T, IDT)
        Implements IAuditInfo

#Region "Properties"
        ''' <summary>
        ''' AuditEngine's pre-update and pre-delete listeners set this through IAuditInfo, replacing
        ''' any value set by SetChanged.
        ''' </summary>
        Private _changedBy As String
        ''' <summary>
        ''' Gets the user who last changed the entity.
        ''' </summary>
        ''' <value>The name of the user who last changed the entity.</value>
        <Auditable( AuditEngine.CHANGED_BY )>
        Public Overridable Property ChangedBy() As String Implements IAuditInfo.ChangedBy
            Get
                Return _changedBy
            End Get
            Protected Friend Set( value As String )
                _changedBy = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing until the entity is first changed or deleted through a session with the audit
        ''' listeners.
        ''' </summary>
        Private _changedDate As Nullable(Of Date)
        ''' <summary>
        ''' Gets the <see cref="Date"/> the entity was last changed.
        ''' </summary>
        ''' <value>The <see cref="Date"/> the entity was last changed.</value>
        <Auditable( AuditEngine.CHANGED_DATE )>
        Public Overridable Property ChangedDate() As Nullable(Of Date) Implements IAuditInfo.ChangedDate
            Get
                Return _changedDate
            End Get
            Protected Friend Set( value As Nullable(Of Date) )
                _changedDate = value
            End Set
        End Property

        ''' <summary>
        ''' AuditEngine's pre-insert listener sets this, replacing any value set by SetCreated.
        ''' </summary>
        Private _createdBy As String
        ''' <summary>
        ''' Gets the user who created the entity.
        ''' </summary>
        ''' <value>The name of the user who created the entity.</value>
        <Auditable( AuditEngine.CREATED_BY )>
        Public Overridable Property CreatedBy() As String Implements IAuditInfo.CreatedBy
            Get
                Return _createdBy
            End Get
            Protected Friend Set( value As String )
                _createdBy = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing until set on insert or by SetCreated.
        ''' </summary>
        Private _createdDate As Nullable(Of Date)
        ''' <summary>
        ''' Gets the <see cref="Date"/> the entity was created.
        ''' </summary>
        ''' <value>The <see cref="Date"/> the entity was created.</value>
        <Auditable( AuditEngine.CREATED_DATE )>
        Public Overridable Property CreatedDate() As Nullable(Of Date) Implements IAuditInfo.CreatedDate
            Get
                Return _createdDate
            End Get
            Protected Friend Set( value As Nullable(Of Date) )
                _createdDate = value
            End Set
        End Property
#End Region

#Region "Constructors"
        Protected Sub New()
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Sets the information about who created the instance.
        ''' </summary>
        Protected Overridable Sub SetCreated()
            ' Date.Now is local time. When AuditEngine's listeners are registered, both values are
            ' overwritten again on insert.
            CreatedBy = CurrentUser.GetName()
            CreatedDate = Date.Now
        End Sub

        ''' <summary>
        ''' Sets the information about who last changed the instance.
        ''' </summary>
        Protected Overridable Sub SetChanged()
            ' When AuditEngine's listeners are registered, both values are overwritten again on
            ' update or delete.
            ChangedBy = CurrentUser.GetName()
            ChangedDate = Date.Now
        End Sub
#End Region
    End Class
End Namespace
