' Builds process-tracking elements for form canvases. ProcessState and ProcessView read the
' current entity's process from the canvas context in LoadActual and turn its key, stage and
' status into node objects. The node classes copy identity data through BaseNode, and their Friend
' constructors take the process objects they mirror. ProcessView also lists every key of the
' process and, when asked, their stages, marking which ones the entity has visited according to
' recorded process events. Its Validate runs on both design and actual loads and records an error
' when both sections are hidden.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Security

Imports LorroZa.Services.Canvas

Namespace Process


    ''' <summary>
    ''' None of these properties carries DataMember, so under the DataContract opt-in model they are
    ''' not part of this element's serialized contract; they are filled only by LoadActual.
    ''' </summary>
    <AllowedTypes(CanvasType.Form)>
    <ElementName(GetType(ElementNames))>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class ProcessState
        Inherits Element


        Public Property CurrentKey As KeyNode

        Public Property CurrentStage As StageNode

        Public Property CurrentStatus As StatusNode

        Public Property ProcessName As String


        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Runs the base load first, then copies the entity's current process position. If there is
        ''' no entity or the entity has no process, the four properties keep their previous values,
        ''' which are Nothing on a fresh instance.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            Dim entity As EntityBase
            Dim ep As EntityProcess


            MyBase.LoadActual(ctx)

            entity = ctx.GetEntity

            If (entity IsNot Nothing) Then

                ep = entity.Process
                If (ep IsNot Nothing) Then
                    ' The current key and stage are passed True for Visited because the entity is
                    ' at them now.
                    Me.CurrentKey = New KeyNode(ep.Key, True)
                    Me.CurrentStage = New StageNode(ep.Stage, True)
                    Me.CurrentStatus = New StatusNode(ep.Status)
                    ' The name comes from ep.Process, the process definition, rather than from the
                    ' entity's position in it.
                    Me.ProcessName = ep.Process.Name
                End If

            End If

        End Sub

    End Class

    ''' <summary>
    ''' Adds nothing to BaseNode; the Friend constructor lets BaseNode copy its data from a
    ''' ProcessStatus.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class StatusNode
        Inherits BaseNode


        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(src As Processes.ProcessStatus)
            MyBase.New(src)
        End Sub

    End Class


    ''' <summary>
    ''' ItemName sets the element name used for each entry when the list is serialized; the other
    ''' list classes below follow the same pattern.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Status")>
    Public NotInheritable Class StatusNodeList
        Inherits List(Of StatusNode)

    End Class


    ''' <summary>
    ''' Describes a decision: the stage that owns it, plus the stage and status the decision moves
    ''' to when executed.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class DecisionNode
        Inherits BaseNode

        <DataMember(Order:=1)>
        Public Property StageID As Integer

        <DataMember(Order:=2)>
        Public Property TargetStage As StageNode

        <DataMember(Order:=3)>
        Public Property TargetStatus As StatusNode


        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(src As Processes.ProcessDecision)
            MyBase.New(src)

            ' GetStage must return a stage here, or this line throws.
            Me.StageID = src.GetStage.Id
            ' Both targets are optional and stay Nothing when the decision sets no stage or
            ' status; a target stage is always built with Visited False.
            If (src.StageOnExecute IsNot Nothing) Then Me.TargetStage = New StageNode(src.StageOnExecute, False)
            If (src.StatusOnExecute IsNot Nothing) Then Me.TargetStatus = New StatusNode(src.StatusOnExecute)

        End Sub

    End Class


    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Decision")>
    Public NotInheritable Class DecisionNodeList
        Inherits List(Of DecisionNode)

    End Class


    ''' <summary>
    ''' KeyID links a stage back to its owning key, which lets ProcessView keep all stages in one
    ''' flat list.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class StageNode
        Inherits BaseNode


        <DataMember(Order:=1)>
        Public Property KeyID As Integer

        <DataMember(Order:=2)>
        Public Property Visited As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(src As Processes.ProcessStage, isVisited As Boolean)
            MyBase.New(src)

            ' GetKey must return a key, or construction throws.
            Me.KeyID = src.GetKey.Id
            Me.Visited = isVisited
        End Sub


    End Class


    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Stage")>
    Public NotInheritable Class StageNodeList
        Inherits List(Of StageNode)

    End Class


    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class KeyNode
        Inherits BaseNode


        <DataMember(Order:=1)>
        Public Property Visited As Boolean


        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(src As Processes.ProcessKey, isVisited As Boolean)
            MyBase.New(src)

            Me.Visited = isVisited
        End Sub

    End Class


    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Key")>
    Public NotInheritable Class KeyNodeList
        Inherits List(Of KeyNode)

    End Class


    <AllowedTypes(CanvasType.Form)>
    <ElementName(GetType(ElementNames))>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class ProcessView
        Inherits Element


        ''' <summary>
        ''' The four Show flags are the serialized design settings. The run-time properties below
        ''' have no DataMember and are rebuilt by LoadActual.
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property ShowKeys As Boolean

        <DataMember(Order:=2)>
        Public Property ShowStages As Boolean

        <DataMember(Order:=3)>
        Public Property ShowVisitedKeys As Boolean

        <DataMember(Order:=4)>
        Public Property ShowVisitedStages As Boolean

        Public Property CurrentKey As KeyNode
        Public Property CurrentStage As StageNode
        Public Property CurrentStatus As StatusNode
        Public Property Keys As KeyNodeList
        Public Property Stages As StageNodeList


        ''' <summary>
        ''' Adds ShowKeys and then ShowStages to the hash, after the base class has added its own
        ''' properties.
        ''' </summary>
        Protected Overrides Sub HashProperties(hash As IncrementalHash)

            MyBase.HashProperties(hash)

            hash.Apply(Me.ShowKeys)
            hash.Apply(Me.ShowStages)

        End Sub

        ''' <summary>
        ''' Validate only records an error and does not stop the load, so nodes are still built even
        ''' when both sections are hidden.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            Dim entity As EntityBase
            Dim ep As EntityProcess

            MyBase.LoadActual(ctx)

            Me.Validate()


            entity = ctx.GetEntity

            If (entity IsNot Nothing) Then

                ep = entity.Process
                If (ep IsNot Nothing) Then

                    Me.CurrentKey = New KeyNode(ep.Key, True)
                    Me.CurrentStage = New StageNode(ep.Stage, True)
                    Me.CurrentStatus = New StatusNode(ep.Status)

                    ' Runs only when the entity has a process; otherwise Keys and Stages keep
                    ' their previous values.
                    InitKeys(ep)

                End If

            End If

        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            Me.Validate()
        End Sub

        ''' <summary>
        ''' Builds Keys in every case, and Stages only when ShowStages is set. Visited IDs are
        ''' fetched once per call from the entity's event history. When the matching ShowVisited
        ''' flag is off, an empty set is used, so every node gets Visited False. Example: with
        ''' ShowVisitedKeys on and visited key IDs {3, 7}, key 7 gets Visited True and key 5 gets
        ''' False.
        ''' </summary>
        Private Sub InitKeys(ep As EntityProcess)
            Dim pvkeys As HashSet(Of Integer)
            ' Starts as Nothing but is read only inside ShowStages branches, where it has always
            ' been assigned by then.
            Dim pvstages As HashSet(Of Integer) = Nothing

            Me.Keys = New KeyNodeList

            If (Me.ShowVisitedKeys) Then
                pvkeys = Events.EntityProcessEvent.GetVisitedKeyIDs(ep.Entity.Id)
            Else
                pvkeys = New HashSet(Of Integer)
            End If

            If (Me.ShowStages) Then

                ' Replaced only when ShowStages is set; otherwise Stages keeps whatever it held
                ' before.
                Me.Stages = New StageNodeList

                If (Me.ShowVisitedStages) Then
                    pvstages = Events.EntityProcessEvent.GetVisitedStageIDs(ep.Entity.Id)
                Else
                    pvstages = New HashSet(Of Integer)
                End If

            End If

            ' Keys follow the order of ListKeys, and the stages of each key are appended to the
            ' single Stages list in that same key order.
            For Each key In ep.Process.ListKeys

                Dim kn = New KeyNode(key, pvkeys.Contains(key.Id))

                If (Me.ShowStages) Then
                    For Each stage In key.ListStages
                        Me.Stages.Add(New StageNode(stage, pvstages.Contains(stage.Id)))
                    Next
                End If

                Me.Keys.Add(kn)

            Next

        End Sub

        ''' <summary>
        ''' Or evaluates both Booleans, and the error is added only when ShowKeys and ShowStages are
        ''' both False.
        ''' </summary>
        Private Sub Validate()

            If Not (Me.ShowKeys Or Me.ShowStages) Then
                MyBase.AddError(0, "All sections cannot be hidden. Must show at least one.")
            End If

        End Sub

    End Class


End Namespace
