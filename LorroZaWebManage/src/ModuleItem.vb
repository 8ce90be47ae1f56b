''' <summary>
''' Defines the base for manageable module items: each has a label, a free-form attribute dictionary
''' and a list of scripts that derived classes fill in their RegisterScripts override. Scripts added
''' by id get the route "#/module/{id}" and, without a given name, the owner's current label, and
''' the list can be turned into a lookup keyed by route. Plugins are module items that also expose
''' an id. Tile groups keep a list of tile types, create an instance of each concrete one, and
''' publish only those whose load conditions hold.
''' </summary>
Public Class ModuleItemAttributes : Inherits Dictionary(Of String, Object)
End Class

Public MustInherit Class ModuleItem
    Property Label As String
    Property Attributes As New ModuleItemAttributes
    Property ModuleScripts As New ModuleScriptCollection(Me)
    ''' <summary>
    ''' Initialize runs before RegisterScripts, so a label set in Initialize is already there when
    ''' scripts copy it as their default name.
    ''' </summary>
    Sub New()
        Initialize()
        RegisterScripts()
    End Sub
    Protected Overridable Sub Initialize()
    End Sub
    Protected Overridable Sub RegisterScripts()
    End Sub
End Class

Public Class ManageModuleScript : Inherits ModuleScript
    Public Sub New(id As String, label As String, script As String)
        Me.ID = id
        Me.Script = script
        Me.Label = label
        ' For example, id "users" gives route "#/module/users".
        Me.Route = String.Format("#/module/{0}", id)
    End Sub
End Class

Public Class ModuleScriptCollection : Inherits List(Of ModuleScript)
    Public Sub New(ByRef item As ModuleItem)
        Me.ModuleItem = item
    End Sub
    Private Property ModuleItem As ModuleItem
    ''' <summary>
    ''' The type argument is stored as the script text, and a Nothing name falls back to the owner's
    ''' label.
    ''' </summary>
    Public Overloads Sub Add(id As String, type As String, Optional name As String = Nothing)
        MyBase.Add(GenerateModuleScript(id, type, name))
    End Sub
    Public Function ToDictionary() As ModuleScriptDictionary
        Dim res As New ModuleScriptDictionary
        For Each scr In Me
            ' DirectCast throws if an entry was added through the base Add as a different
            ' ModuleScript subclass.
            Dim ms As ManageModuleScript = DirectCast(scr, ManageModuleScript)
            ' Two scripts with the same id share a route, so Add throws ArgumentException on the
            ' second one.
            res.Add(ms.Route, ms)
        Next
        Return res
    End Function
    Private Function GenerateModuleScript(id As String, script As String, name As String) As ManageModuleScript
        Return New ManageModuleScript(id, If(name, Me.ModuleItem.Label), script)
    End Function

End Class

Public Class ModuleScriptDictionary : Inherits Dictionary(Of String, ManageModuleScript)
End Class

Public MustInherit Class ModulePlugin
    Inherits ModuleItem
    Public MustOverride ReadOnly Property PluginID As String
End Class

Public Class ModuleTileGroup

    Private _tileTypes As New List(Of Type)
    Private _tileInstances As New List(Of ModuleTile)
    Private _tiles As New List(Of ModuleTile)
    Public Property Name As String

    Public Sub New(name As String, ParamArray tiles() As Type)
        Me.Name = name
        _tileTypes = New List(Of Type)(tiles)
    End Sub

    Property Tiles As List(Of ModuleTile)
        Get
            Return _tiles
        End Get
        Private Set(value As List(Of ModuleTile))
            _tiles = value
        End Set
    End Property

    Public Sub Activate()
        ' Populate rebuilds all instances first, and only tiles passing MeetsLoadConditions get
        ' UpdateState and end up in Tiles.
        Dim loadTiles As New List(Of ModuleTile)
        Populate()
        For Each ti In _tileInstances
            If ti.MeetsLoadConditions() Then
                ti.UpdateState()
                loadTiles.Add(ti)
            End If
        Next
        Me.Tiles = loadTiles
    End Sub

    Public Sub Populate()
        Dim tileInstance As ModuleTile = Nothing
        Me._tileInstances.Clear()

        For Each tT In _tileTypes
            If tT.IsAbstract = False Then

                ' TryCast yields Nothing for types not derived from ModuleTile, which are skipped.
                tileInstance = TryCast(Activator.CreateInstance(tT), ModuleTile)
                If tileInstance IsNot Nothing Then
                    _tileInstances.Add(tileInstance)
                End If
            End If
        Next
        ' Tiles now points to the same list as _tileInstances until Activate assigns a new one.
        Me.Tiles = _tileInstances
    End Sub

End Class
