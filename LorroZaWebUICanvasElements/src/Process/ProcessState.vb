' Defines a process-state canvas element, its toolbox entry, and the editor feature that edits its
' display settings. ProcessState holds font size, orientation and four section-visibility flags,
' along with current key, stage and status nodes and a process name. ProcessStateFeature.Load
' copies the six display settings from the element into its own editor properties. Save copies
' them back and then adds warnings if all four sections are hidden. SetInitializationData supplies
' the orientation choices under the same "orientation" key that the Orientation ListEditor names.
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Web.Mvc

Namespace Process

    Public Class ProcessState
        Inherits Element

#Region " Private Vars "
        Private _CurrentKey As KeyNodeUIO
        Private _CurrentStage As StageNodeUIO
        Private _CurrentStatus As StatusNodeUIO
        Private _ProcessName As String
        ''' <summary>
        ''' Defaults are font size 12, vertical orientation and every section shown, so a new
        ''' element starts with all four sections visible.
        ''' </summary>
        Private _FontSize As Integer = 12
        ''' <summary>
        ''' This default equals the lowercase "vertical" value offered by ProcessStateFeature's
        ''' orientation list.
        ''' </summary>
        Private _Orientation As String = "vertical"
        Private _ShowProcess As Boolean = True
        Private _ShowKey As Boolean = True
        Private _ShowStage As Boolean = True
        Private _ShowStatus As Boolean = True
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Sets the element's display name, client script name and a default width of 300, and sets
        ''' IsCreatable to False.
        ''' </summary>
        Public Sub New()
            Me.ComponentName = "Process State"
            Me.ComponentScript = "PDJS.Canvas.Core.Process.ProcessState"
            Me.Width = 300
            Me.IsCreatable = False
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Unlike the display settings below, CurrentKey, CurrentStage, CurrentStatus and
        ''' ProcessName have no MapsToAttribute, and ProcessStateFeature never loads or saves them.
        ''' </summary>
        Public Property CurrentKey As KeyNodeUIO
            Get
                Return _CurrentKey
            End Get
            Set(value As KeyNodeUIO)
                _CurrentKey = value
            End Set
        End Property

        Public Property CurrentStage As StageNodeUIO
            Get
                Return _CurrentStage
            End Get
            Set(value As StageNodeUIO)
                _CurrentStage = value
            End Set
        End Property

        Public Property CurrentStatus As StatusNodeUIO
            Get
                Return _CurrentStatus
            End Get
            Set(value As StatusNodeUIO)
                _CurrentStatus = value
            End Set
        End Property

        Public Property ProcessName As String
            Get
                Return _ProcessName
            End Get
            Set(value As String)
                _ProcessName = value
            End Set
        End Property

        ''' <summary>
        ''' The six properties marked MapsToAttribute are the same six that ProcessStateFeature
        ''' copies in Load and Save.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property FontSize As Integer
            Get
                Return _FontSize
            End Get
            Set(value As Integer)
                _FontSize = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property Orientation As String
            Get
                Return _Orientation
            End Get
            Set(value As String)
                _Orientation = value
            End Set
        End Property


        <MapsToAttributeAttribute()>
        Public Property ShowProcess As Boolean
            Get
                Return _ShowProcess
            End Get
            Set(value As Boolean)
                _ShowProcess = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property ShowKey As Boolean
            Get
                Return _ShowKey
            End Get
            Set(value As Boolean)
                _ShowKey = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property ShowStage As Boolean
            Get
                Return _ShowStage
            End Get
            Set(value As Boolean)
                _ShowStage = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property ShowStatus As Boolean
            Get
                Return _ShowStatus
            End Get
            Set(value As Boolean)
                _ShowStatus = value
            End Set
        End Property
#End Region

    End Class

    <RestrictToCanvasTypes(CanvasType.None)>
    Public Class ToolboxProcessState
        Inherits ToolBoxElementValidated(Of ProcessState)
        ''' <summary>
        ''' Passes "State", the "information.png" image and "Process" to the base constructor, which
        ''' is generic over ProcessState.
        ''' </summary>
        Public Sub New()
            MyBase.New("State", "information.png", "Process")
        End Sub
    End Class

    <ResourceAssignment(GetType(CanvasRx), "ProcessState")>
    Public Class ProcessStateFeature
        Inherits Feature(Of ProcessState)

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

#Region " Public Properties "

        ''' <summary>
        ''' The Order numbers run 1 to 4 for the visibility flags and start again at 1 to 2 for
        ''' FontSize and Orientation.
        ''' </summary>
        <Order(1)>
        <BooleanEditor()>
        Public Property ShowProcess As Boolean

        <Order(2)>
        <BooleanEditor()>
        Public Property ShowKey As Boolean

        <Order(3)>
        <BooleanEditor()>
        Public Property ShowStage As Boolean

        <Order(4)>
        <BooleanEditor()>
        Public Property ShowStatus As Boolean


        <Order(1)>
        <FontSizeEditor()>
        Public Property FontSize As Integer

        ''' <summary>
        ''' "orientation" is the key that SetInitializationData adds the option list under, so the
        ''' two strings must stay identical.
        ''' </summary>
        <Order(2)>
        <ListEditor("orientation")>
        Public Property Orientation As String

#End Region

#Region " Overridden Methods "

        ''' <summary>
        ''' Reads from Target into the editor properties; Save does the reverse for the same six
        ''' values.
        ''' </summary>
        Public Overrides Sub Load()
            FontSize = MyBase.Target.FontSize
            ShowProcess = MyBase.Target.ShowProcess
            ShowKey = MyBase.Target.ShowKey
            ShowStage = MyBase.Target.ShowStage
            ShowStatus = MyBase.Target.ShowStatus
            Orientation = MyBase.Target.Orientation
        End Sub

        ''' <summary>
        ''' Target is updated before validation runs, so hidden-section warnings are recorded but do
        ''' not stop the values from being written.
        ''' </summary>
        Public Overrides Sub Save()
            MyBase.Target.FontSize = FontSize
            MyBase.Target.ShowProcess = ShowProcess
            MyBase.Target.ShowKey = ShowKey
            MyBase.Target.ShowStage = ShowStage
            MyBase.Target.ShowStatus = ShowStatus
            MyBase.Target.Orientation = Orientation
            ' For example, if all four flags are False, four warnings are added, one per flag,
            ' each carrying the same message.
            ValidateAtLeastOneVisibleSection()
        End Sub

        Protected Overrides Sub SetInitializationData(ByVal data As System.Collections.Generic.Dictionary(Of String, Object))
            ' Dictionary.Add throws if "orientation" is already present, so this must be the only
            ' place the key is added to data.
            data.Add("orientation", GetOrientationList())
        End Sub

        Private Function GetOrientationList() As List(Of ListItem)
            Return New List(Of ListItem) From {
                New ListItem("Horizontal", "horizontal"),
                New ListItem("Vertical", "vertical")
            }
        End Function

#End Region

#Region " Private Methods "

        Private Sub ValidateAtLeastOneVisibleSection()
            Dim message As String = "At least one section must be visible."

            ' Checks the editor's own properties, which hold the same values as Target at this
            ' point because Save has just copied them across.
            If Not Me.ShowProcess AndAlso Not Me.ShowKey AndAlso Not Me.ShowStage AndAlso Not Me.ShowStatus Then
                MyBase.Errors.AddWarning(NameOf(ShowProcess), message, Nothing)
                MyBase.Errors.AddWarning(NameOf(ShowKey), message, Nothing)
                MyBase.Errors.AddWarning(NameOf(ShowStage), message, Nothing)
                MyBase.Errors.AddWarning(NameOf(ShowStatus), message, Nothing)
            End If
        End Sub
#End Region

    End Class

End Namespace
