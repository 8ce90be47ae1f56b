
Imports LorroZa.Core
Imports Sydatra.Core
Imports LorroZa.Models.Common
Imports LorroZa.Web

Namespace Processes.ProcessNodes
Public Class FeatureGeneral
    Inherits Feature(Of ProcessNode)
    
#Region "Public Methods"

    ''' <summary>
    ''' Without a target, Data keeps its empty default and every flag stays False.
    ''' </summary>
    Public Overrides Sub Populate()
        If HasTarget Then
            Data = New ProcessNodeModel(Target)
            NodeClass = Target.NodeClass
            ' Custom ids are offered for every node class, while custom icons are offered only for
            ' ProcessKey.
            HasCustomId = True
            HasCustomIcon = IsNodeClass(Of ProcessKey)()

            ' If decision, show the hidden option
            If IsNodeClass(Of ProcessDecision)() Then
                ' The class check goes by NodeClass, so the cast relies on NodeClass matching the
                ' real type of Target.
                Dim decision As ProcessDecision = CType(CObj(Target), ProcessDecision)
                IsHidden = decision.IsHidden
                HasHidden = True
            End If
        End If
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"id", Data.ID},
            {"name", Data.Name}
        }
    End Function

    Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"id", Data.ID},
            {"name", Data.Name},
            {"icon", Data.Icon}
        }
    End Function

    ''' <summary>
    ''' Icon, name and description are set on Target before the custom id check. A duplicate id
    ''' raises the rule violation after those fields have already changed.
    ''' </summary>
    Public Overrides Sub Save()
        Target.Icon = Data.Icon
        Target.Name = Data.Name
        Target.Description = Data.Description
        If Not Target.SetCustomId(Data.CustomId, True) Then
            RuleViolationManager.Throw(Of FeatureGeneral, String)(Me, Function(o) o.Data.CustomId, "The specified Custom ID is already in use.")
        End If

        ' NodeClass must be set, by Populate or by the posted data, before Save; a Nothing
        ' NodeClass makes IsNodeClass throw.
        If IsNodeClass(Of ProcessDecision)() Then
            Dim decision As ProcessDecision = CType(CObj(Target), ProcessDecision)
            decision.IsHidden = IsHidden
        End If
    End Sub

#End Region

#Region "Public Helpers"

    ''' <summary>
    ''' Compares only the bare type name, case-sensitively. For example, "ProcessDecision" matches
    ''' IsNodeClass(Of ProcessDecision) but "processdecision" does not.
    ''' </summary>
    Public Function IsNodeClass(Of T As ProcessNode)() As Boolean
        Return NodeClass.Equals(GetType(T).Name)
    End Function

#End Region

#Region "Properties"

    ' ProcessNodeModel
    Public Property Data As New ProcessNodeModel()

    ' Specifies if the current NodeClass supports CustomIDs
    Public Property HasCustomId As Boolean

    ' Specifies if the current NodeClass supports CustomIcons
    ' If the NodeClass is not supported, then the icon will 
    ' set automatically on save
    Public Property HasCustomIcon As Boolean

    ' Specifies if the current NodeClass supports being hidden
    Public Property HasHidden As Boolean

    ' Specifies if the current ProcessNode is hidden
    Public Property IsHidden As Boolean

    ' Class name of current ProcessNode
    Public Property NodeClass As String

#End Region

End Class
End Namespace
