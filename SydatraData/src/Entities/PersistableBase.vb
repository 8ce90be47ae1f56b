' Base class for persisted entities of type T keyed by IDT. It exposes the Id, sends Delete,
' Persist and Load to CurrentSession, and defines equality and hashing for use in lists and hash
' sets. An entity is transient while its Id equals IDT's default. Two transient entities are equal
' only if they are the same object; otherwise equality compares Ids. The nested CustomX helper
' finds entities by a string CustomID using cached HQL queries.
Imports System.Text
Imports NHibernate

Namespace Entities

    ''' <summary>
    ''' T must be the deriving class itself, which lets Load return T and lets Equals cast to it.
    ''' </summary>
    Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, IDT), IDT)
        Implements IPersistable(Of IDT)

#Region " Fields "

        Private _id As IDT
        Public Overridable Property Id() As IDT _
        Implements IPersistable(Of IDT).Id
            Get
                Return _id
            End Get
            Protected Set(ByVal value As IDT)
                _id = value
            End Set
        End Property

        ''' <summary>
        ''' Explicit implementation that exposes Id as an Object, for code working with
        ''' IPersistableObject without knowing IDT.
        ''' </summary>
        Private ReadOnly Property ObjectID() As Object _
        Implements IPersistableObject.ObjectID
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Cached hash, set only when GetHashCode first runs while the entity is transient.
        ''' </summary>
        Private _hash As Integer?

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

#End Region

#Region " Methods "

        Public Overridable Sub Delete() _
        Implements IPersistableObject.Delete, IPersistable(Of IDT).Delete
            CurrentSession.Delete(Me)
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' Because of the TryCast to T, an object that is not a T is never equal to this one,
            ' even if the Ids match.
            Dim other = TryCast(obj, T)
            If other Is Nothing Then Return False
            ' If only one side is transient, its default Id compares unequal to the other side's
            ' real Id.
            If IsTransient() AndAlso other.IsTransient() Then
                Return ReferenceEquals(Me, other)
            Else
                Return Equals(Id, other.Id)
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            If _hash.HasValue Then
                Return _hash.Value
            End If
            ' While the Id is the default, the object-identity hash is computed once and cached,
            ' and later calls return it even after an Id is assigned. So an entity added to a
            ' HashSet before saving is still found after saving. Only an entity whose first hash
            ' call comes after its Id is set uses the Id's hash.
            If Object.Equals(Id, CType(Nothing, IDT)) Then
                _hash = MyBase.GetHashCode()
                Return _hash.Value
            Else
                Return Id.GetHashCode()
            End If
        End Function

        Public Shared Function GetQuery(ByVal name As String) As IQuery
            Return CurrentSession.GetQuery(name)
        End Function

        ''' <summary>
        ''' Equals and ToString call this method. GetHashCode repeats the same default-Id test
        ''' directly, so overriding this does not change hashing.
        ''' </summary>
        Protected Overridable Function IsTransient() As Boolean
            Return Object.Equals(Id, CType(Nothing, IDT))
        End Function

        ''' <summary>
        ''' Returns Nothing when no row has the id, because CurrentSession.Load uses ISession.Get.
        ''' </summary>
        Public Shared Function Load(ByVal id As IDT) As T
            Return CurrentSession.Load(Of T)(id)
        End Function

        Public Overridable Sub Persist() _
        Implements IPersistableObject.Persist, IPersistable(Of IDT).Persist
            CurrentSession.Persist(Me)
        End Sub

        Public Overrides Function ToString() As String
            If Me.IsTransient Then
                Return String.Format("{0} [transient]", Me.GetType.Name)
            Else
                Return String.Format("{0} [{1}]", Me.GetType.Name, Id)
            End If
        End Function

#End Region

#Region " Nested Types "

        Protected NotInheritable Class CustomX

            Private Sub New()
            End Sub

#Region " Methods "

            ''' <summary>
            ''' A blank or whitespace-only id returns False without querying. The class name goes
            ''' into the HQL text, so XT must be a mapped entity with that name and a CustomID
            ''' property.
            ''' </summary>
            Public Shared Function Exists(Of XT)(ByVal customID As String) As Boolean
                If String.IsNullOrWhiteSpace(customID) Then
                    Return False
                Else
                    Dim hql As New StringBuilder
                    hql.Append("select 1 from ")
                    hql.Append(GetType(XT).Name)
                    hql.Append(" where CustomID = :id")
                    Return IQueryExtensions.Exists(CustomX.CreateQuery(hql, customID))
                End If
            End Function

            Public Shared Function Load(Of XT)(ByVal customID As String) As XT
                Dim hql As New StringBuilder
                hql.Append("from ")
                hql.Append(GetType(XT).Name)
                hql.Append(" where CustomID = :id")
                Return IQueryExtensions.Result(Of XT)(CustomX.CreateQuery(hql, customID))
            End Function

            Private Shared Function CreateQuery(ByVal hql As StringBuilder, ByVal customId As String) As IQuery
                ' The id is bound with SetAnsiString, which makes it a non-Unicode string
                ' parameter.
                Return CustomX.CreateQuery(hql).SetAnsiString("id", customId)
            End Function

            Private Shared Function CreateQuery(ByVal hql As StringBuilder) As IQuery
                ' Both lookups cache their results in the MediumTerm region.
                Return CurrentSession.CreateQuery(hql.ToString(), CacheRegion.MediumTerm)
            End Function

#End Region

        End Class

#End Region

    End Class

End Namespace
