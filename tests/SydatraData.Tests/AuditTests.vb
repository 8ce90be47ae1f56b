Imports NHibernate.Engine
Imports NHibernate.Event
Imports Sydatra.Core.Security

Public Class AuditTests

    <Fact>
    Public Sub InsertsOfMappedEntitiesAreStampedOnTheEntityAndItsRowState()
        Factory.Init()
        Dim sf = CType(SessionManager.GetFactory(), ISessionFactoryImplementor)
        Dim persister = sf.GetEntityPersister(GetType(Note).FullName)
        Dim note As New Note()
        ' One slot for each mapped property, in the persister's order, as NHibernate passes the
        ' row state to pre-insert listeners.
        Dim state(persister.PropertyNames.Length - 1) As Object

        ' The user name "carol" holds only inside this block, while the listener runs.
        Using CurrentUser.AsUser("carol")
            ' Single() also checks that exactly one pre-insert listener is configured. NHibernate
            ' treats a True result as a veto, so False means the insert goes ahead.
            Assert.False(CType(sf, NHibernate.Impl.SessionFactoryImpl).EventListeners.PreInsertEventListeners.Single().OnPreInsert(New PreInsertEvent(note, 1, state, persister, Nothing)))
        End Using

        Assert.Equal("carol", note.CreatedBy)
        ' NHibernate writes the state array and not the entity, so the stamp has to be found in
        ' both.
        Assert.Equal("carol", state(Array.IndexOf(persister.PropertyNames, "CreatedBy")))
        Assert.Equal(CObj(note.CreatedDate), state(Array.IndexOf(persister.PropertyNames, "CreatedDate")))
    End Sub

End Class
