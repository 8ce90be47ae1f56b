' Presents a process's statuses to the client in two forms. Populate serializes one
' ProcessStatusModel per status id into the Status string. GetClientInitData sends the process id
' along with a lighter list of anonymous objects built directly from Target. Both read
' Target.Status, so Target must be set before either is called.
Imports LorroZa.Models.Common
Imports LorroZa.Core
Imports Sydatra.Core

Namespace Processes
Public Class FeatureStatus
    Inherits Feature(Of Process)


#Region "Public Methods"

    Public Overrides Sub Populate()
        Status = Serializer.Serialize(Target.Status.Select(Function(item) New ProcessStatusModel(item.Id)).ToList())
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
                        {"processId", Target.Id},
                        {"statusList", GetStatusList()}
                     }
    End Function

    Public Function GetStatusList() As List(Of Object)
        ' Each entry is boxed with CObj so the anonymous objects fit a List(Of Object); Decisions
        ' holds a count, not the decisions themselves.
        Return Target.Status.Select(Function(item) CObj(New With {
                                               .Id = item.Id,
                                               .CustomId = item.CustomId,
                                               .Icon = item.Icon,
                                               .Name = item.Name,
                                               .Decisions = item.DecisionCount()
                                            })).ToList()
    End Function

#End Region

#Region "Properties"

    Public Property Status As String

#End Region

End Class
End Namespace
