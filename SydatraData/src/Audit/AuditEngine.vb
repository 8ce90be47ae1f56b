#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml.Linq

Imports Sydatra.Core.Security
Imports Sydatra.Data.Entities

Imports NHibernate
Imports NHibernate.Cfg
Imports NHibernate.Event
Imports NHibernate.Persister.Entity
Imports NHibernate.Proxy

#End Region

Namespace Audit
    ''' <summary>
    ''' Triggers that audit the changes made to the database.
    ''' </summary>
    Public NotInheritable Class AuditEngine
        Implements IPostDeleteEventListener
        Implements IPostInsertEventListener
        Implements IPostUpdateEventListener
        Implements IPreDeleteEventListener
        Implements IPreInsertEventListener
        Implements IPreUpdateEventListener

#Region "Private Constants/Fields"
        ''' <summary>
        ''' Audit builds the procedure name from this schema: a class named Customer with no
        ''' Auditable name calls [log].[AuditCustomer].
        ''' </summary>
        Public Const AUDIT_SCHEMA As String = "[log]"
        Public Const AUDIT_ID As String = "[AuditId]"
        Public Const AUDIT_DATE As String = "[AuditDate]"
        Public Const AUDIT_EVENT As String = "[AuditEvent]"

        ''' <summary>
        ''' These are used as Auditable names on AuditInfoBase. AddParameter drops the brackets and
        ''' prefixes "@", so the procedures take @RowCreatedBy and so on.
        ''' </summary>
        Public Const CREATED_BY As String = "[RowCreatedBy]"
        Public Const CREATED_DATE As String = "[RowCreatedDate]"
        Public Const CHANGED_BY As String = "[RowChangedBy]"
        Public Const CHANGED_DATE As String = "[RowChangedDate]"

        Private Shared ReadOnly Log As Logging.ILog = Logging.LogManager.GetLogger( Of AuditEngine )()
#End Region

#Region "Properties"
        ''' <summary>
        ''' Off by default. While False, no audit rows are written, but the pre-listeners still
        ''' stamp the created and changed fields.
        ''' </summary>
        Private Shared _IsEnabled As Boolean = False
        ''' <summary>
        ''' Gets or sets whether or not the audit trail is enabled.
        ''' </summary>
        ''' <value>
        ''' <see langword="True" /> if enabled; <see langword="False" /> otherwise.
        ''' </value>
        Public Shared Property IsEnabled() As Boolean
            Get
                Return _IsEnabled
            End Get
            Set( value As Boolean )
                _IsEnabled = value
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Prevents other types from allocating an instance.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Adds the NHibernate event listeners to fire auditing after database transactions.
        ''' </summary>
        ''' <param name="config">The <see cref="Configuration" />.</param>
        Friend Shared Sub AddListeners( config As Configuration )
            ' One instance serves all six events. Assigning new arrays replaces any listeners
            ' already configured for these events rather than adding to them.
            Dim engine As New AuditEngine

            config.EventListeners.PreDeleteEventListeners = {engine}
            config.EventListeners.PreInsertEventListeners = {engine}
            config.EventListeners.PreUpdateEventListeners = {engine}

            config.EventListeners.PostDeleteEventListeners = {engine}
            config.EventListeners.PostInsertEventListeners = {engine}
            config.EventListeners.PostUpdateEventListeners = {engine}
        End Sub

#Region "IPostDeleteEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PostDelete" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PostDeleteEvent" /> instance containing the event data.</param>
        Private Sub OnPostDelete( ev As PostDeleteEvent ) Implements IPostDeleteEventListener.OnPostDelete
            ' An AuditException thrown by Audit propagates out of this listener after the row has
            ' already been deleted.
            If IsEnabled Then Audit( ev.Entity, AuditEvent.Delete )
        End Sub
#End Region

#Region "IPostInsertEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PostInsert" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PostInsertEvent" /> instance containing the event data.</param>
        Private Sub OnPostInsert( ev As PostInsertEvent ) Implements IPostInsertEventListener.OnPostInsert
            If IsEnabled Then Audit( ev.Entity, AuditEvent.Insert )
        End Sub
#End Region

#Region "IPostUpdateEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PostUpdate" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PostUpdateEvent" /> instance containing the event data.</param>
        Private Sub OnPostUpdate( ev As PostUpdateEvent ) Implements IPostUpdateEventListener.OnPostUpdate
            ' The update is still written when only IgnoreUpdates properties changed; only the
            ' audit row is skipped.
            If IsEnabled AndAlso IsDirty( ev ) Then Audit( ev.Entity, AuditEvent.Update )
        End Sub
#End Region


#Region "IPreDeleteEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PreDelete" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PreDeleteEvent" /> instance containing the event data.</param>
        Private Function OnPreDelete( ev As PreDeleteEvent ) As Boolean Implements IPreDeleteEventListener.OnPreDelete
            Dim info = TryCast( ev.Entity, IAuditInfo )
            If info IsNot Nothing Then
                info.ChangedBy = CurrentUser.GetName
                ' The entity and the state array are both set. NHibernate writes from the state
                ' array, while Audit reads the entity's properties by reflection.
                info.ChangedDate = Date.Now

                SetProperty( ev.Persister, ev.DeletedState, "ChangedBy", info.ChangedBy )
                SetProperty( ev.Persister, ev.DeletedState, "ChangedDate", info.ChangedDate )
            End If

            ' Returning False lets the delete proceed; True would veto it.
            Return False
        End Function
#End Region

#Region "IPreInsertEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PreInsert" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PreInsertEvent" /> instance containing the event data.</param>
        Private Function OnPreInsert( ev As PreInsertEvent ) As Boolean Implements IPreInsertEventListener.OnPreInsert
            Dim info = TryCast( ev.Entity, IAuditInfo )
            If info IsNot Nothing Then
                info.CreatedBy = CurrentUser.GetName
                ' The stamp overwrites anything set earlier through SetCreated.
                info.CreatedDate = Date.Now

                SetProperty( ev.Persister, ev.State, "CreatedBy", info.CreatedBy )
                SetProperty( ev.Persister, ev.State, "CreatedDate", info.CreatedDate )
            End If

            ' Returning False lets the insert proceed; True would veto it.
            Return False
        End Function
#End Region

#Region "IPreUpdateEventListener Implementation"
        ''' <summary>
        ''' Handles the <see cref="E:PreUpdate" /> event.
        ''' </summary>
        ''' <param name="ev">The <see cref="PreUpdateEvent" /> instance containing the event data.</param>
        Private Function OnPreUpdate( ev As PreUpdateEvent ) As Boolean Implements IPreUpdateEventListener.OnPreUpdate
            Dim info = TryCast( ev.Entity, IAuditInfo )
            If info IsNot Nothing Then
                info.ChangedBy = CurrentUser.GetName
                info.ChangedDate = Date.Now

                SetProperty( ev.Persister, ev.State, "ChangedBy", info.ChangedBy )
                ' If the persister maps no property of this name, only the entity is changed.
                SetProperty( ev.Persister, ev.State, "ChangedDate", info.ChangedDate )
            End If

            ' Returning False lets the update proceed; True would veto it.
            Return False
        End Function
#End Region

        ''' <summary>
        ''' Audits the change to the database.
        ''' </summary>
        ''' <param name="obj">The object being audited.</param>
        ''' <param name="ev">The value describing the audit (i.e. Insert or Update).</param>
        Private Shared Sub Audit( obj As Object, ev As AuditEvent )
            Dim type = obj.GetType
            ' The attribute is not inherited, so it must be on the concrete class itself. Without
            ' it, no audit row is written.
            Dim attr = type.GetCustomAttributes( GetType( AuditableAttribute ), False ).
                Cast( Of AuditableAttribute ).FirstOrDefault

            If attr IsNot Nothing Then
                Dim name = If( attr.Name, "Audit" & type.Name )
                Dim sql As String = $"{AUDIT_SCHEMA}.[{name}]"

                Try
                    Using cmd As IDbCommand = CurrentSession.CreateCommand( sql, False )
                        AddParameter( cmd, "auditEvent", ev )
                        AddParameters( cmd, obj, type )
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As SqlException
                    ' SQL errors are mapped to a DatabaseError code so the message names the
                    ' cause. Other failures get the generic message and no code.
                    Dim code = DatabaseException.ToErrorCode( ex )
                    If code = DatabaseError.DatabaseNotFound Then
                        Throw New AuditException( code, ex,
                                                  My.Resources.AUDIT_DB_NOT_FOUND )
                    ElseIf code = DatabaseError.ProcedureNotFound Then
                        Throw New AuditException( code, ex,
                                                  My.Resources.AUDIT_SP_NOT_FOUND )
                    Else
                        Throw New AuditException( code, ex,
                                                  My.Resources.AUDIT_FAILED )
                    End If
                Catch ex As Exception
                    Throw New AuditException( ex,
                                              My.Resources.AUDIT_FAILED )
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Adds the audit SCHEMA parameters to the command.
        ''' </summary>
        ''' <param name="cmd">The <see cref="IDbCommand" />.</param>
        ''' <param name="obj">The object to be audited.</param>
        ''' <param name="type">The <see cref="Type" /> of object.</param>
        Private Shared Sub AddParameters( cmd As IDbCommand, obj As Object, type As System.Type )
            ' Non-public properties are included. Attributes are read without inheritance, so an
            ' override of an audited property must repeat Auditable.
            Dim properties = type.GetProperties( BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic )
            For Each prop As PropertyInfo In properties
                Dim attr = prop.GetCustomAttributes( GetType( AuditableAttribute ), False ).
                    Cast( Of AuditableAttribute ).FirstOrDefault
                If attr IsNot Nothing Then
                    Dim value = prop.GetValue( obj )
                    If attr.IsComponent Then
                        If value IsNot Nothing Then
                            ' This recurses on the value's runtime type. The component's
                            ' parameters share the parent's parameter list.
                            AddParameters( cmd, value, value.GetType )
                        End If
                    Else
                        Dim n = If( attr.Name, prop.Name )
                        ' A referenced persistable entity is recorded by its ObjectID, and XML as
                        ' an unformatted string.
                        Dim component = TryCast( value, IPersistableObject )
                        Dim xml = TryCast( value, XDocument )
                        If component IsNot Nothing Then
                            AddParameter( cmd, n, component.ObjectID )
                        ElseIf xml IsNot Nothing Then
                            AddParameter( cmd, n, xml.ToString( SaveOptions.DisableFormatting ) )
                        Else
                            AddParameter( cmd, n, value )
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds the parameter to the command.
        ''' </summary>
        ''' <param name="cmd">The <see cref="IDbCommand" />.</param>
        ''' <param name="paramName">Name of the parameter.</param>
        ''' <param name="paramValue">The parameter value.</param>
        Private Shared Sub AddParameter( cmd As IDbCommand, paramName As String, paramValue As Object )
            cmd.Parameters.Add( New SqlParameter( "@" & paramName.Trim( "["c, "]"c ), paramValue ) )
        End Sub

        ''' <summary>
        ''' Checks if the entity is dirty.
        ''' </summary>
        ''' <param name="ev">The <see cref="PostUpdateEvent" /> instance containing the event data.</param>
        ''' <returns>
        ''' <see langword="True" /> if the states contained in <see name="PostUpdateEvent"/>
        ''' are different; otherwise, <see langword="false" />.
        ''' </returns>
        Private Shared Function IsDirty( ev As PostUpdateEvent ) As Boolean
            ' Without both states nothing can be compared, so the update is audited.
            If ev.OldState Is Nothing OrElse ev.State Is Nothing Then
                Return True
            End If

            Dim obj = ev.Entity
            ' Only classes marked HasIgnoreUpdates are compared property by property. All others
            ' are always audited.
            If obj.GetType() _
                   .IsDefined( GetType( HasIgnoreUpdatesAttribute ), True ) = False Then
                Return True
            End If

            ' This resolves a proxy to its mapped class so the metadata lookup succeeds.
            Dim guess = NHibernateProxyHelper.GuessClass( ev.Entity )
            Dim propNames = ev.Session.Factory.GetClassMetadata( guess ).PropertyNames
            Dim props = obj.GetType().GetProperties( BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic )
            ' Each ignored property maps to its index in the mapped names. An unmapped property
            ' gives -1, which never matches a state index.
            Dim props_ignore = props.Where( Function( p ) p.IsDefined( GetType( IgnoreUpdatesAttribute ), True ) ) _
                .Select( Function( p ) Array.IndexOf( propNames, p.Name ) ) _
                .ToHashSet()
            ' The class is marked but ignores no mapped property, so any update is audited.
            If props_ignore.Count = 0 Then
                Return True
            End If
            
            For i As Integer = 0 To ev.OldState.Length - 1
                If props_ignore.Contains( i ) Then
                    If Log.IsDebugEnabled Then
                        Log.DebugFormat( "Ignored: {0}.{1}", guess.Name, propNames(i) )
                    End If
                    Continue For
                End If

                ' The shared Equals treats two Nothing values as equal and otherwise uses the
                ' values' own Equals.
                If Not Equals( ev.OldState(i), ev.State(i) ) Then
                    Return True
                End If
            Next

            ' Every non-ignored property is unchanged, so no audit row is written.
            Return False
        End Function

        ''' <summary>
        ''' Sets the value for an <see cref="IAuditInfo"/> object.
        ''' </summary>
        ''' <param name="persister">The <see cref="IEntityPersister" />.</param>
        ''' <param name="state">The object's current state.</param>
        ''' <param name="name">The name of the audit property.</param>
        ''' <param name="value">The value for the property.</param>
        Private Shared Sub SetProperty( persister As IEntityPersister, state As Object(), name As String, value As Object )
            Dim index As Integer = Array.IndexOf( persister.PropertyNames, name )
            ' If the property is missing from the mapping, the state is left as it is.
            If index >= 0 Then
                state(index) = value
            End If
        End Sub
#End Region
    End Class
End Namespace
