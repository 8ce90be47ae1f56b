' Describes one status owned by a process; the Friend constructor is reached through
' ProcessStatusSet.Add, which ties it to that process. The count and InUse checks run named
' queries keyed by this status's Id, so they reflect stored rows only.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit

Namespace Processes
    <Auditable()> _
    Public Class ProcessStatus
        Inherits ElementWithCustomId(Of ProcessStatus, Integer)

        Private _icon As String
        Private _process As Process

        <Auditable("ProcessId")> _
        Public Overridable Property Process() As Process
            Get
                Return _process
            End Get
            Protected Set(value As Process)
                _process = value
            End Set
        End Property
        <Auditable()> _
        Public Overridable Property Icon() As String
            Get
                ' Blank icons read and store as Nothing, so empty and whitespace values are never
                ' kept.
                Return If([String].IsNullOrWhiteSpace(_icon), Nothing, _icon)
            End Get
            Set(value As String)
                If [String].IsNullOrWhiteSpace(value) Then
                    _icon = Nothing
                Else
                    _icon = value
                End If
            End Set
        End Property

        Protected Sub New()
        End Sub

        Friend Sub New(process As Process, name As String, icon As String)
            MyBase.New(name, Nothing)
            Me.Process = process
            Me.Icon = icon
        End Sub

        Public Overridable Function DecisionCount() As Long
            Return GetQuery("ProcessStatus.DecisionCount").SetInt32("id", Me.Id).Count()
        End Function

        Public Overridable Function EntityCount() As Long
            Return GetQuery("ProcessStatus.EntityCount").SetInt32("id", Me.Id).Count()
        End Function

        Public Overrides Sub [Delete]()
            ' Removal goes through the owning process's Status set first; only when that set
            ' reports False is the row deleted directly.
            If Not Me.Process.Status.Delete(Me) Then
                MyBase.Delete()
            End If
        End Sub

        Public Overridable Function InUse() As Boolean
            Return GetQuery("ProcessStatus.InUse").SetInt32("id", Me.Id).Exists()
        End Function

    End Class
End Namespace
