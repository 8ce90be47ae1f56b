' Hooks into NHibernate's save pipeline to stamp and audit entities, with AddListeners registering
' one shared instance for all six pre and post insert, update and delete events. The pre-events
' write the current user and time into any IAuditInfo entity and into the state array NHibernate
' persists, whatever IsEnabled says. While the shared IsEnabled flag is on, the post-events call a
' stored procedure in the [log] schema for classes marked Auditable, passing their Auditable
' properties as parameters. Updates are audited only when IsDirty finds a change outside
' IgnoreUpdates properties.
Imports System.Reflection
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports log4net
Imports NHibernate
Imports NHibernate.Cfg
Imports NHibernate.Engine
Imports NHibernate.Event
Imports NHibernate.Persister.Entity
Imports NHibernate.Proxy
Imports Sydatra.Core.Security

Namespace Internals
   Public NotInheritable Class AuditEngine
      Implements IPostDeleteEventListener, IPostInsertEventListener, IPostUpdateEventListener, IPreDeleteEventListener, IPreInsertEventListener, IPreUpdateEventListener

#Region " Constants "

      ''' <summary>
      ''' Schema prefix of every audit procedure, so a class Customer with no explicit name calls
      ''' [log].[AuditCustomer].
      ''' </summary>
      Public Const AUDIT_SCHEMA As String = "[log]"

      ' columns
      Public Const AUDIT_ID As String = "[AuditId]"
      Public Const AUDIT_DATE As String = "[AuditDate]"
      Public Const AUDIT_EVENT As String = "[AuditEvent]"

      ' these columns are present in the target table; these should *never* be audited, as they are always updated on 
      ' the LOB entity through the persistence layer on another table's trigger; auditing these columns results in 
      ' _duplicate_ inserts into the audit table 
      Public Const CREATED_BY As String = "[RowCreatedBy]"
      Public Const CREATED_DATE As String = "[RowCreatedDate]"
      Public Const CHANGED_BY As String = "[RowChangedBy]"
      Public Const CHANGED_DATE As String = "[RowChangedDate]"

#End Region

#Region " Fields "

      Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(AuditEngine))
      Private Shared _IsEnabled As Boolean = False

#End Region

#Region " Properties "

      ''' <summary>
      ''' Shared by every listener instance and False by default, so no audit procedure runs until
      ''' it is switched on.
      ''' </summary>
      Public Shared Property IsEnabled As Boolean
         Get
            Return _IsEnabled
         End Get
         Set(value As Boolean)
            _IsEnabled = value
         End Set
      End Property

#End Region

#Region " Constructors "

      ''' <summary>
      ''' Private, so instances come only from AddListeners.
      ''' </summary>
      Private Sub New()
         MyBase.New
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Assigns a one-element array to each of the six listener lists, replacing whatever was
      ''' registered there before. Call it before building the session factory from this
      ''' configuration.
      ''' </summary>
      Friend Shared Sub AddListeners(config As Configuration)
         Dim ae As New AuditEngine()
         config.EventListeners.PreDeleteEventListeners = {ae}
         config.EventListeners.PreInsertEventListeners = {ae}
         config.EventListeners.PreUpdateEventListeners = {ae}
         config.EventListeners.PostDeleteEventListeners = {ae}
         config.EventListeners.PostInsertEventListeners = {ae}
         config.EventListeners.PostUpdateEventListeners = {ae}
      End Sub

#Region " Audit records "

      Private Sub IPostDeleteEventListener_OnPostDelete(ev As PostDeleteEvent) Implements IPostDeleteEventListener.OnPostDelete
         If IsEnabled Then Audit(ev.Session, ev.Entity, AuditEvent.Delete)
      End Sub

      Private Sub IPostInsertEventListener_OnPostInsert(ev As PostInsertEvent) Implements IPostInsertEventListener.OnPostInsert
         If IsEnabled Then Audit(ev.Session, ev.Entity, AuditEvent.Insert)
      End Sub

      Private Sub IPostUpdateEventListener_OnPostUpdate(ev As PostUpdateEvent) Implements IPostUpdateEventListener.OnPostUpdate
         ' Unlike insert and delete, an update is audited only when IsDirty reports a change
         ' outside the IgnoreUpdates properties.
         If IsEnabled AndAlso IsDirty(ev) Then Audit(ev.Session, ev.Entity, AuditEvent.Update)
      End Sub

      ''' <summary>
      ''' The class attribute is read without inheritance, so a class is audited only when it
      ''' carries Auditable itself. The auditEvent parameter is added first, then one parameter per
      ''' Auditable property.
      ''' </summary>
      Private Shared Sub Audit(session As ISession, obj As Object, ev As AuditEvent)
         Dim type As Type = obj.GetType()
         Dim attr As AuditableAttribute = AuditableAttribute.GetAttribute(type)

         ' audits are only logged for classes that are specifically decorated as such; see the 'AuditableAttribute'
         If attr IsNot Nothing Then
            Dim objName As String = If(attr.Name, "Audit" + type.Name)
            Dim spName As String = String.Concat(AUDIT_SCHEMA, ".[", objName, "]")
            Try
               Using cmd As IDbCommand = CurrentSession.CreateCommand(spName, False)
                  AddParameter(cmd, "auditEvent", ev)
                  AddParameters(cmd, obj, type)
                  cmd.ExecuteNonQuery()
               End Using
            Catch ex As SqlException
               ' SQL errors are mapped to a DatabaseError code so a missing database or a missing
               ' procedure gets its own message. Every other failure, including errors while
               ' reading properties, is wrapped as a general audit failure.
               Dim code As DatabaseError = DatabaseException.ToErrorCode(ex)
               If code = DatabaseError.DatabaseNotFound Then
                  Throw New AuditException(code, ex, My.Resources.AUDIT_DB_NOT_FOUND)
               ElseIf code = DatabaseError.ProcedureNotFound Then
                  Throw New AuditException(code, ex, My.Resources.AUDIT_SP_NOT_FOUND)
               Else
                  Throw New AuditException(code, ex, My.Resources.AUDIT_FAILED)
               End If
            Catch ex As Exception
               Throw New AuditException(ex, My.Resources.AUDIT_FAILED)
            End Try
         End If
      End Sub

      Private Shared Sub AddParameters(cmd As IDbCommand, obj As Object, type As Type)
         Dim ps As PropertyInfo() = type.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
         For Each pi As PropertyInfo In ps
            Dim propname As String
            Dim attr As AuditableAttribute = AuditableAttribute.GetAttribute(pi, True)
            If attr IsNot Nothing Then
               Dim propval As Object = pi.GetValue(obj)
               If attr.IsComponent Then
                  ' if this property is itself considered auditable and a component of a parent container, recursively
                  ' invoke and iterate its auditable properties
                  If propval IsNot Nothing Then
                     ' Component values add their parameters to the same command as the parent's
                     ' properties; a Nothing component adds none.
                     AddParameters(cmd, propval, propval.GetType())
                  End If
               Else
                  ' else, if this property is auditable, attempt to add a new parameter corresponding to the property
                  propname = If(attr.Name, pi.Name)
                  Dim pers As IPersistableObject = TryCast(propval, IPersistableObject)
                  If pers IsNot Nothing Then
                     ' Referenced persistable objects are passed as their ObjectId, so the
                     ' procedure receives the key rather than the object.
                     AddParameter(cmd, propname, pers.ObjectId)
                  Else
                     ' A Nothing value is passed as DBNull, so the procedure receives NULL.
                     AddParameter(cmd, propname, If(propval, DBNull.Value))
                  End If
               End If
            End If
         Next
      End Sub

      Private Shared Sub AddParameter(cmd As IDbCommand, paramName As String, paramValue As Object)
         cmd.Parameters.Add(New SqlParameter("@" + paramName, paramValue))
      End Sub

#End Region

#Region " Update support "

      ''' <summary>
      ''' Returns False when either state array is missing. Each property marked IgnoreUpdates is
      ''' mapped to its index in the mapped property names. With none marked, any update counts as a
      ''' change; otherwise only a difference at an unmarked index does. Example: names {Name,
      ''' Description, Counter} with Counter marked give ignored {2}, so changing only Counter
      ''' returns False. A marked property that is not mapped yields -1, which matches no slot.
      ''' </summary>
      Private Shared Function IsDirty(ev As PostUpdateEvent) As Boolean
         If ev.OldState IsNot Nothing AndAlso ev.State IsNot Nothing Then
            Dim propertyNames As String() = ev.Session.Factory.GetClassMetadata(ev.Entity.GetType()).PropertyNames
            Dim ignoredProperties As Integer() = ev.Entity.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Where(Function(p) p.IsDefined(GetType(IgnoreUpdatesAttribute), True)).[Select](Function(p) Array.IndexOf(propertyNames, p.Name)).ToArray()

            If ignoredProperties.Length = 0 Then Return True
            For i As Integer = 0 To ev.OldState.Length - 1
               ' Object.Equals handles Nothing on either side, so a value changing to or from null
               ' counts as a change.
               If Not ignoredProperties.Contains(i) AndAlso Not Object.Equals(ev.OldState(i), ev.State(i)) Then
                  Return True
               End If
            Next
         End If
         Return False
      End Function

      ''' <summary>
      ''' Writes a value into an event's state array by the persister's property name, and does
      ''' nothing when the entity maps no such name. NHibernate writes from the state array, so
      ''' changing only the entity in a pre-event would not reach the database.
      ''' </summary>
      Private Shared Sub SetProperty(persister As IEntityPersister, state As Object(), name As String, value As Object)
         Dim index As Integer = Array.IndexOf(persister.PropertyNames, name)
         If index >= 0 Then
            state(index) = value
         End If
      End Sub

#End Region

#Region " Event handlers: Updating properties "

      ''' <summary>
      ''' Stamps the deleting user and time into both the entity and the deleted state. Returning
      ''' False tells NHibernate not to veto the operation, and the insert and update handlers below
      ''' follow the same pattern.
      ''' </summary>
      Private Function IPreDeleteEventListener_OnPreDelete(ev As PreDeleteEvent) As Boolean Implements IPreDeleteEventListener.OnPreDelete
         Dim auditable As IAuditInfo = TryCast(ev.Entity, IAuditInfo)
         If auditable IsNot Nothing Then
            auditable.ChangedBy = UserInfo.GetCurrentUserName()
            auditable.ChangedDate = DateTime.Now
            SetProperty(ev.Persister, ev.DeletedState, "ChangedBy", auditable.ChangedBy)
            SetProperty(ev.Persister, ev.DeletedState, "ChangedDate", auditable.ChangedDate)
         End If
         Return False
      End Function

      Private Function IPreInsertEventListener_OnPreInsert(ev As PreInsertEvent) As Boolean Implements IPreInsertEventListener.OnPreInsert
         Dim auditable As IAuditInfo = TryCast(ev.Entity, IAuditInfo)
         If auditable IsNot Nothing Then
            ' Insert sets only the created pair and leaves the changed pair as it was.
            auditable.CreatedBy = UserInfo.GetCurrentUserName()
            auditable.CreatedDate = DateTime.Now
            SetProperty(ev.Persister, ev.State, "CreatedBy", auditable.CreatedBy)
            SetProperty(ev.Persister, ev.State, "CreatedDate", auditable.CreatedDate)
         End If
         Return False
      End Function

      Private Function IPreUpdateEventListener_OnPreUpdate(ev As PreUpdateEvent) As Boolean Implements IPreUpdateEventListener.OnPreUpdate
         Dim auditable As IAuditInfo = TryCast(ev.Entity, IAuditInfo)
         If auditable IsNot Nothing Then
            auditable.ChangedBy = UserInfo.GetCurrentUserName()
            auditable.ChangedDate = DateTime.Now
            SetProperty(ev.Persister, ev.State, "ChangedBy", auditable.ChangedBy)
            SetProperty(ev.Persister, ev.State, "ChangedDate", auditable.ChangedDate)
         End If
         Return False
      End Function

#End Region

#End Region

   End Class
End Namespace
