' Stores a snapshot of a ViewState's bounds, design and page index as an NHibernate-mapped audit
' entity, one row per view id and view state id. Save looks up the existing row through the named
' query TransientState.Load and then either overwrites its fields or builds and persists a new
' instance. Bounds and Design are held as objects and pass through the BoundsXML and DesignXML
' properties as XML strings. A Nothing string reads back as an empty object. Purge runs a separate
' named query with a single mask parameter.
Imports Sydatra.Data
Imports NHibernate.Criterion

Namespace Queries

    Friend Class TransientState
        Inherits Sydatra.Data.Entities.AuditInfoBase(Of TransientState, Integer)

#Region " Lifecycle "

        ''' <summary>
        ''' Parameterless constructor for NHibernate, which needs one to create instances when it
        ''' loads rows.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Copies only the identifying keys; Save sets Bounds, Design and PageIndex itself before
        ''' persisting.
        ''' </summary>
        Private Sub New(ByVal state As ViewState)
            Me.View = state.View
            Me.ViewStateID = state.ViewStateId
        End Sub

#End Region

#Region " Shared Methods "

        Friend Shared Function Load(ByVal state As ViewState) As TransientState
            ' The parameter names vid and vsid must match the named query; Save treats a Nothing
            ' result as meaning no snapshot is stored yet.
            Return GetQuery("TransientState.Load").SetInt32("vid", state.View.Id).SetAnsiString("vsid", state.ViewStateId).Result(Of TransientState)()
        End Function

        Friend Shared Sub Save(ByVal state As ViewState)
            Dim current As TransientState = TransientState.Load(state)
            If Not current Is Nothing Then
                ' update current milestone
                current.Bounds = state.Bounds.Clone()
                current.Design = state.Design.Clone()
                current.PageIndex = state.PageIndex

            Else
                ' break refs on current milestone and save state snapshot
                Dim tstate As New TransientState(state)
                tstate.Bounds = state.Bounds.Clone()
                tstate.Design = state.Design.Clone()
                tstate.PageIndex = state.PageIndex
                tstate.Persist()
            End If
        End Sub

        Friend Shared Sub Purge(ByVal mask As String)
            GetQuery("TransientState.Purge").SetAnsiString("mask", mask).Execute()
        End Sub

#End Region

#Region " Private Members "

#Region " Properties "

        Protected Overridable Property BoundsXML() As String
            Get
                Return Sydatra.Core.Internals.ContractSerializer.ToXML(Of ViewBounds)(Me.Bounds, False)
            End Get
            Set(value As String)
                ' A missing column value gives a fresh empty ViewBounds rather than leaving Bounds
                ' as Nothing.
                If value Is Nothing Then
                    Me.Bounds = New ViewBounds()
                Else
                    Me.Bounds = Sydatra.Core.Internals.ContractSerializer.FromXML(Of ViewBounds)(value)
                End If
            End Set
        End Property

        Protected Overridable Property DesignXML() As String
            Get
                Return Sydatra.Core.Internals.ContractSerializer.ToXML(Of ViewDesign)(Me.Design, False)
            End Get
            Set(value As String)
                ' Same as BoundsXML: a Nothing string gives a new empty ViewDesign.
                If value Is Nothing Then
                    Me.Design = New ViewDesign()
                Else
                    Me.Design = Sydatra.Core.Internals.ContractSerializer.FromXML(Of ViewDesign)(value)
                End If
            End Set
        End Property

        Protected Friend Overridable Property Bounds() As ViewBounds
        Protected Friend Overridable Property Design() As ViewDesign
        Protected Friend Overridable Property PageIndex() As Integer
        Protected Friend Overridable Property View() As View
        Protected Friend Overridable Property ViewStateID() As String
#End Region

#End Region

    End Class

End Namespace
