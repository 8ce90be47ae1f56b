Imports LorroZa.Models.Common
Imports LorroZa.Core
Imports Sydatra.Core

Namespace Processes
Public Class FeatureGeneral
    Inherits Feature(Of Process)


#Region "Public Methods"

    ''' <summary>
    ''' Populates the <seealso cref="Data"/> and sets the <seealso cref="LorroZa.Core.Process.IsActive"/> property on the client side.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Populate()
        If HasTarget Then
            Data = New ProcessModel(Target)
            ' IsActive is copied out of Data so it is edited on its own; Save copies it back.
            IsActive = Data.IsActive
        End If
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"id", Data.ID},
            {"name", Data.Name}
        }
    End Function

    ''' <summary>
    ''' Processes always report the fixed "GEARS.PNG" icon, the same one ProcessTreeNode uses for a
    ''' process.
    ''' </summary>
    Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"id", Data.ID},
            {"name", Data.Name},
            {"icon", "GEARS.PNG"}
        }
    End Function

    ''' <summary>
    ''' IsActive must go into Data before Data.Save. Otherwise the stored value is whatever IsActive
    ''' the posted Data carried.
    ''' </summary>
    Public Overrides Sub Save()
        Data.IsActive = IsActive
        Data.Save(Target)
    End Sub

#End Region

#Region "Properties"

    ' Persistence model for Process
    Public Property Data As New ProcessModel()

    ' Specifies if the current Process is active
    Public Property IsActive As Boolean

#End Region

End Class
End Namespace
