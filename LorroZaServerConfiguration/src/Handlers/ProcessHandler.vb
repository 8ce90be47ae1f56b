Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Sydatra.Data
Imports LorroZa.Core

Namespace Handlers
    ''' <summary>
    ''' Imports every &lt;proc&gt; under &lt;processes&gt;. Statuses come first, then the Key, Stage
    ''' and Decision tree, and last the links from Decisions to Stages and Statuses, because those
    ''' links need the new IDs of nodes created earlier.
    ''' </summary>
    Friend NotInheritable Class ProcessHandler : Inherits ImportHandler

#Region " Constructors "

        Friend Sub New(ByVal task As ImportTask)
            MyBase.New(task)
        End Sub

#End Region

#Region " Methods "

        Friend Overrides Sub PreImport(ByVal root As XElement)
            PreImportCheck("SELECT * FROM [dbo].[Process]", "Found Processes.")
        End Sub

        Friend Overrides Sub Import(ByVal root As XElement)
            If root.<processes>.<proc>.Any() Then
                AddInfo("Importing Processes ...")

                ' Each process gets its own DataSession, so one process is fully persisted before
                ' the next is read.
                For Each e As XElement In root.<processes>.<proc>
                    Using New DataSession()
                        Me.ImportProcess(e)
                    End Using
                Next
            End If
        End Sub

        Private Sub ImportProcess(ByVal e As XElement)
            ' Name and Description.
            Dim name As String = GetString(e.<name>)
            Dim desc As String = GetString(e.<desc>)
            Me.SetAction("Creating Process: {0} ...", name)

            ' Integer.Parse throws if the type attribute is missing or not numeric, which stops
            ' the whole import.
            Dim typeCode As Integer = Integer.Parse(e.@type)
            Dim entityType As EntityType = Me.Task.LoadEntityType(typeCode)
            Dim proc As New Processes.Process(entityType, name, desc)
            proc.IsActive = ImportHandler.ParseBoolean(e.@active, True)
            proc.Persist()

            ' Import Statuses first so that it can be mapped when importing Nodes.
            For Each stat In e.<stat>
                Me.ImportStatus(proc, stat)
            Next

            ' Keys are nodes on the Process.  It is the environment in which the
            ' process resides.  Each Process has at least one key.  Because a Key
            ' is a Node, it is stored in the same table within the data store and
            ' the tree structure is supported in the same manner.  Depending on the
            ' the Process Key, Status shifts may occurr that have to be controlled
            ' to work for interactive as well as unatended shifts.  For example, a
            ' Journal in a Portfolio; the Status shift may only be allowed when using
            ' a batch process and not interactively during the day.  Therefore such
            ' shifts are configured directly on Decision Nodes within the tree.
            Me.ImportKeys(proc, e)

            ' Decision Nodes may result in state changes for Stages and Status.
            ' These are updated after the proces tree structure is created in
            ' order to ensure the mapped state nodes have been imported.
            Me.UpdateDecisions(e)
        End Sub

        Private Sub ImportStatus(ByVal proc As Processes.Process, ByVal e As XElement)
            Dim icon As String = e.@icon
            Dim name As String = GetString(e.<name>)
            If Log.IsDebugEnabled Then
                Log.DebugFormat("Adding Process Status: {0} ...", name)
            End If

            Dim stat As Processes.ProcessStatus = proc.Status.Add(name, icon)
            stat.Description = GetString(e.<desc>)

            ' The custom ID is set only when cid has text. A missing or blank cid leaves the
            ' status without one.
            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                stat.SetCustomId(e.@cid, False)
            End If

            stat.Persist()

            ' Create an ID mapping for the Legacy import file and the new data
            ' store ID.
            Dim legacyID As Integer = Integer.Parse(e.@id)
            ' LoadStatus in UpdateDecision resolves decision links through this mapping, so it
            ' must be registered before UpdateDecisions runs.
            Task.RegisterID(Of Processes.ProcessStatus)(legacyID, stat.Id)
        End Sub

        ''' <summary>
        ''' Processes each Key node in order, each with its own nodes.
        ''' </summary>
        Private Sub ImportKeys(ByVal proc As Processes.Process, ByVal e As XElement)
            ' Only direct <node> children whose type is "ProcessKey" are taken here. Nodes of
            ' other types at this level are not imported.
            For Each key In Me.GetNodes(Of Processes.ProcessKey)(e)
                Me.ImportKey(proc, key)
            Next
        End Sub

        ''' <summary>
        ''' Imports a Process Key.
        ''' </summary>
        ''' <remarks>XElement structure attributes are identical to Process Node.</remarks>
        Private Sub ImportKey(ByVal proc As Processes.Process, ByVal e As XElement)
            Dim name As String = GetString(e.<name>)
            Dim desc As String = GetString(e.<desc>)
            Me.SetAction("Adding Process Key: {0} ...", name)

            Dim key As New Processes.ProcessKey(name, desc)
            key.Icon = e.@icon

            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                key.SetCustomId(e.@cid, False)
            End If

            proc.Children.Add(key)
            key.Persist()

            Me.ImportKeyFolders(key, e)
            Me.ImportStages(key, e)
        End Sub

        Private Sub ImportKeyFolders(ByVal key As Processes.ProcessKey, ByVal parent As XElement)
            For Each f In parent.<hidden>.<folder>

                ' Get the mapped 'real' ID for the Folder.  Add it to the hidden
                ' folders.  Because the folder may not exist yet, it will simply
                ' remove all that are invalid.
                Dim id As Integer = Integer.Parse(f.@id)
                Dim folder As Explorer.ExplorerFolder = Task.LoadExplorerFolder(id)
                key.HiddenFolders.Add(folder)
            Next
        End Sub

        ''' <summary>
        ''' Processes Stage nodes sequentially as children of the current item.
        ''' </summary>
        Private Sub ImportStages(ByVal parent As Processes.ProcessNode, ByVal e As XElement)
            For Each stage In Me.GetNodes(Of Processes.ProcessStage)(e)
                Me.ImportStage(parent, stage)
            Next
        End Sub

        ''' <summary>
        ''' Imports a Process Stage.
        ''' </summary>
        ''' <remarks>XElement structure attributes are identical to Process Node.</remarks>
        Private Sub ImportStage(ByVal parent As Processes.ProcessNode, ByVal e As XElement)
            Dim name As String = GetString(e.<name>)
            Dim desc As String = GetString(e.<desc>)
            Dim stage As New Processes.ProcessStage(name, desc)
            stage.Icon = e.@icon

            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                stage.SetCustomId(e.@cid, False)
            End If

            parent.Children.Add(stage)
            stage.Persist()

            Dim legacyID As Integer = Integer.Parse(e.@id)
            ' Decisions anywhere in this process may point at this stage through their stage
            ' attribute. LoadStage resolves that reference through this mapping.
            Task.RegisterID(Of Processes.ProcessStage)(legacyID, stage.Id)

            Me.ImportDecisions(stage, e)
        End Sub

        ''' <summary>
        ''' Processes Decision nodes sequentially as the child of the current
        ''' item.
        ''' </summary>
        Private Sub ImportDecisions(ByVal parent As Processes.ProcessNode, ByVal e As XElement)
            ' Only decisions that are direct children of a stage are created. UpdateDecisions
            ' scans all descendants later, so every decision it finds with a link must have been
            ' created here, or LoadDecision cannot find it.
            For Each node In Me.GetNodes(Of Processes.ProcessDecision)(e)
                Me.ImportDecision(parent, node)
            Next
        End Sub

        Private Sub ImportDecision(ByVal parent As Processes.ProcessNode, ByVal e As XElement)
            Dim name As String = GetString(e.<name>)
            Dim desc As String = GetString(e.<desc>)
            Dim node As New Processes.ProcessDecision(name, desc)
            node.Icon = e.@icon
            node.IsHidden = ParseBoolean(e.@hidden, False)

            ' The @ axis returns Nothing only when the attribute is absent. An empty nex value is
            ' still passed to Load.
            If e.@nex IsNot Nothing Then
                node.Expression = Expressions.NamedExpression.Load(e.@nex)
            End If

            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                node.SetCustomId(e.@cid, False)
            End If

            ' The added and removed elements hold comma-separated tag lists, for example
            ' "hot,priority".
            Me.ImportTags(node.TagsAdded, GetString(e.<added>))
            Me.ImportTags(node.TagsRemoved, GetString(e.<removed>))

            parent.Children.Add(node)
            node.Persist()

            ' Create an ID mapping for the Legacy import file and the new data
            ' store ID.
            Dim legacyID As Integer = Integer.Parse(e.@id)
            Task.RegisterID(Of Processes.ProcessDecision)(legacyID, node.Id)
        End Sub

        Private Sub ImportTags(ByVal tags As Tags.TagSet, ByVal csv As String)
            If Not String.IsNullOrWhiteSpace(csv) Then
                ' Split does not trim. "a, b" adds "a" and " b", and ",," adds empty strings.
                Dim value As String() = csv.Split(","c)
                For Each t In value
                    tags.Add(t)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Obtains elements of the current collection for the given type.
        ''' </summary>
        ''' <remarks>Well suited for Keys, Stages and Decisions within a Process.</remarks>
        Private Shared Function GetNodes(Of T)(ByVal parent As XElement) As IEnumerable(Of XElement)
            ' Matching is on the CLR class name, so GetType(ProcessStage).Name gives
            ' "ProcessStage". Renaming a node class stops it matching existing export files.
            Return parent.<node>.Where(Function(child) child.@type = GetType(T).Name)
        End Function

        Private Function LoadDecision(ByVal refID As Integer) As Processes.ProcessDecision
            ' Resolve the Source ID to the Target ID.
            Dim id As Integer = Task.ResolveID(Of Processes.ProcessDecision)(refID)

            ' Load the Item.
            Dim item As Processes.ProcessDecision = Processes.ProcessDecision.Load(id)
            If item Is Nothing Then
                ' The message shows the resolved target ID, not the legacy refID from the file.
                Me.FailTask("Process Decision '{0}' not found.", id)
            End If

            Return item
        End Function

        Private Function LoadStage(ByVal refID As Integer) As Processes.ProcessStage
            ' Resolve the Source ID to the Target ID.
            Dim id As Integer = Task.ResolveID(Of Processes.ProcessStage)(refID)

            ' Load the Item.
            Dim item As Processes.ProcessStage = Processes.ProcessStage.Load(id)
            If item Is Nothing Then
                Me.FailTask("Process Stage '{0}' not found.", id)
            End If

            Return item
        End Function

        Private Function LoadStatus(ByVal refID As Integer) As Processes.ProcessStatus
            ' Resolve the Source ID to the Target ID.
            Dim id As Integer = Task.ResolveID(Of Processes.ProcessStatus)(refID)

            ' Load the Item.
            Dim item As Processes.ProcessStatus = Processes.ProcessStatus.Load(id)
            If item Is Nothing Then
                Me.FailTask("Process Status '{0}' not found.", id)
            End If

            Return item
        End Function

        ''' <summary>
        ''' Processes Decision nodes and configures any links to State nodes.
        ''' </summary>
        Private Sub UpdateDecisions(ByVal parent As XElement)
            For Each e In Me.GetDecisions(parent)
                Me.UpdateDecision(e)
            Next
        End Sub

        ''' <summary>
        ''' Update a process decision.
        ''' </summary>
        ''' <remarks>
        ''' The Stage And Status on execute must be stages resulting from this 
        ''' processes hierarchy itself (i.e. Stage/Status Nodes in this Process).
        ''' For this reason it is safe to update the Decision here to contain
        ''' these values since they will be created at the time this is processed.
        ''' </remarks>
        Private Sub UpdateDecision(ByVal e As XElement)
            ' A missing stage or stat attribute gives an empty value, and that link is left as it
            ' is.
            Dim stageID As Integer? = ImportHandler.ParseInteger(e.@stage)
            Dim statID As Integer? = ImportHandler.ParseInteger(e.@stat)

            ' Decisions with neither link are never loaded, which saves a lookup for each plain
            ' decision.
            If stageID.HasValue OrElse statID.HasValue Then
                ' Find the decision.
                Dim id As Integer = Integer.Parse(e.@id)
                Dim decision As Processes.ProcessDecision = Me.LoadDecision(id)

                ' Processes Stage and Status update.
                If stageID.HasValue Then decision.StageOnExecute = Me.LoadStage(stageID.Value)
                If statID.HasValue Then decision.StatusOnExecute = Me.LoadStatus(statID.Value)
            End If
        End Sub

        Private Shared Function GetDecisions(ByVal parent As XElement) As IEnumerable(Of XElement)
            ' The ... axis searches all depths, unlike GetNodes, which reads direct children only.
            ' The literal must equal GetType(ProcessDecision).Name.
            Return parent...<node>.Where(Function(child) child.@type = "ProcessDecision")
        End Function

#End Region

    End Class
End Namespace
