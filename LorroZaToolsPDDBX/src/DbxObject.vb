Imports System.Xml.Linq
Imports Sydatra.Core.CLI
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Logging
Imports LorroZa.Core.Objects

''' <summary>
''' A database object of the tool (table, view, function, procedure, trigger or task), as listed
''' in the embedded Objects.xml. Its install task creates its newest version; its upgrade tasks
''' bring a recorded older version up, in version order. Each install and upgrade is recorded in
''' the object's ObjectInfo.
''' </summary>
Friend NotInheritable Class DbxObject

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DbxObject)()
    ''' <summary>
    ''' Objects of other types run after the seed data and the check constraints.
    ''' </summary>
    Private Shared ReadOnly NonTaskTypes As String() = {"System", "Schema", "Table", "View"}

    Friend ReadOnly Property Type As String
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property InstallTask As DbxTask
    Friend ReadOnly Property UpgradeTasks As List(Of DbxTask)

    Friend ReadOnly Property IsTask As Boolean
        Get
            Return Not NonTaskTypes.Contains(Type, StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The newest version: the one the install task creates and the last upgrade task reaches.
    ''' </summary>
    Friend ReadOnly Property Version As Integer
        Get
            Return UpgradeTasks.Select(Function(t) t.Version).Concat({InstallTask.Version}).Max()
        End Get
    End Property

    Private Sub New(e As XElement)
        Type = e.@type
        Name = e.@name
        InstallTask = New DbxTask(e.Element("install"))
        UpgradeTasks = e.Elements("upgrade").Select(Function(x) New DbxTask(x)).OrderBy(Function(t) t.Version).ToList()
    End Sub

    ''' <summary>
    ''' Reads the objects in install order; /objects lists them.
    ''' </summary>
    Friend Shared Function LoadObjects(clp As YACLParser) As List(Of DbxObject)
        Dim objects = LoadDocument().Root.Elements("object").Select(Function(e) New DbxObject(e)).ToList()

        If clp("objects") Then
            Console.WriteLine()
            For Each obj In objects
                Console.WriteLine("{0,-10} {1,-50} v{2}", obj.Type, obj.Name, obj.Version)
            Next
        End If

        Return objects
    End Function

    Friend Shared Function LoadDocument() As XDocument
        Return ResourceLoader.GetDocument(Of DbxObject)("Objects.xml")
    End Function

    ''' <param name="upgrading">True when the object is new to a database being upgraded.</param>
    Friend Sub Install(dal As DAL, upgrading As Boolean)
        Log.InfoFormat("{0} {1} {2} v{3} ...", If(upgrading, "Adding", "Installing"), Type, Name, Version)
        InstallTask.Execute(dal, Name)

        ' Objects installed before the Object table itself have nowhere to be recorded.
        If Not dal.ObjectTableExists() Then Return

        Using New CoreTransaction()
            Dim info As New ObjectInfo(Type, Name)
            info.AddInstallEntry(Version)
            info.Persist()
        End Using
    End Sub

    Friend Sub Upgrade(dal As DAL, info As ObjectInfo)
        For Each t In UpgradeTasks.Where(Function(x) x.Version > info.Version)
            Log.InfoFormat("Upgrading {0} {1} to v{2} ...", Type, Name, t.Version)
            t.Execute(dal, Name)

            Using New CoreTransaction()
                info.AddUpgradeEntry(t.Version)
                info.Persist()
            End Using
        Next
    End Sub

End Class

''' <summary>
''' One install or upgrade step of a DbxObject: an embedded script, an upgrade action (an
''' IDbxAction class of this tool, by name), or both, the script first.
''' </summary>
Friend NotInheritable Class DbxTask

    Friend ReadOnly Property Version As Integer
    Friend ReadOnly Property Script As String
    Friend ReadOnly Property Action As String
    ''' <summary>
    ''' Shown before the user confirms an install or upgrade.
    ''' </summary>
    Friend ReadOnly Property Warn As String

    Friend Sub New(e As XElement)
        Version = CInt(e.@version)
        Script = e.@script
        Action = e.@action
        Warn = e.@warn
    End Sub

    Friend Sub Execute(dal As DAL, name As String)
        If Not String.IsNullOrWhiteSpace(Script) Then
            dal.ExecuteScript(Script, True)
        End If

        If Not String.IsNullOrWhiteSpace(Action) Then
            Dim type = GetType(DbxTask).Assembly.GetType(GetType(DbxTask).Namespace & "." & Action, True)
            ' Actions work through the core classes, which read the system settings.
            dal.InitSystemSetting()
            DirectCast(Activator.CreateInstance(type, True), IDbxAction).Execute(dal, name)
        End If
    End Sub

End Class
