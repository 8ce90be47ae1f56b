' Command-line driver that installs or upgrades a database. Execute reads the switches, loads the
' object definitions, opens connections and then lets IsInstall choose a path from the switches
' and from whether the target exists and is empty. Install creates the database when it is
' missing, installs every object, runs the theme, data and check-constraint scripts and stamps the
' version. Upgrade first checks the current version and can take a backup, then runs scripts and
' upgrades non-task objects before task objects. After a failure, install can drop a database it
' created and upgrade can restore its backup, each after confirmation unless Quiet is set.
Imports Sydatra.Core.CLI
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports LorroZa.Core.Objects
Imports Version = System.Version

Friend NotInheritable Class DBX : Inherits DBX_Base

    '===========================================================================
    '	Class Members
    '===========================================================================

    Private Shared ReadOnly VER_MIN_DBX As New Version("5.3.0.80")
    ''' <summary>
    ''' Set only once CheckDatabaseVersion accepts the database, just before UpgradeDatabase runs;
    ''' it stays unset on the install path.
    ''' </summary>
    Friend Shared FromVersion As Version

    ''' <summary>
    ''' Set from the q switch. When True, no prompt is shown, so every confirmation counts as yes
    ''' and a backup is taken only if the backup switch is given.
    ''' </summary>
    Private Shared Quiet As Boolean
    Private Shared Objects As List(Of DbxObject)

    Friend Sub New()
    End Sub

    '===========================================================================
    '	Class Methods
    '===========================================================================

    Friend Shared Sub Execute(clp As YACLParser)
        Quiet = clp("q")
        CurrentUser.System()

        Try
            ' Definitions are loaded before any connection is opened, and the objects switch stops
            ' right after loading.
            Objects = DbxObject.LoadObjects(clp)
            If clp("objects") Then Return

            InitConnections(clp, Quiet)

            If clp("history") Then
                TargetDAL.DumpHistory()
                Return
            End If

            ' Existence is checked once here, and the same value drives both the
            ' install-or-upgrade choice and the later cleanup decision.
            Dim exists = DatabaseExists()
            If IsInstall(clp, exists) Then
                TryInstallDatabase(clp, exists)
            Else
                TryUpgradeDatabase(clp)
            End If

        Catch ex As Exception
            ' Any exception from the steps above, including a permission or argument check, ends
            ' here and is logged rather than propagated out of Execute.
            LogException(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' With both switches the call throws. With install, an existing database must be empty and a
    ''' missing one needs CREATE ANY DATABASE. With upgrade, the database must exist and not be
    ''' empty. With neither switch, an existing database is installed only if empty, otherwise
    ''' upgraded, and a missing one is installed after the permission check. For example, no
    ''' switches and an existing database with tables returns False.
    ''' </summary>
    Private Shared Function IsInstall(clp As YACLParser, exists As Boolean) As Boolean

        Dim install = clp("install")
        Dim upgrade = clp("upgrade")

        If install AndAlso upgrade Then
            Throw New Exception("Cannot use /install and /upgrade together.")
        End If

        ' Emptiness is queried only for an existing database; a missing database counts as empty.
        Dim [empty] = If(exists, DatabaseEmpty(), True)

        If install Then
            If exists Then
                If Not Quiet Then
                    Console.WriteLine()
                    Log.InfoFormat("Database [{0}] already exists.", CSB.DatabaseName)
                End If
                If Not [empty] Then
                    Throw New Exception(String.Format("Database [{0}] must be empty.", CSB.DatabaseName))
                End If
            Else
                If Not Quiet Then
                    Console.WriteLine()
                    Log.InfoFormat("Database [{0}] does not exist.", CSB.DatabaseName)
                End If
                If Not HasCreateAnyDatabase() Then
                    Throw New Exception("The server permission 'CREATE ANY DATABASE' is required.")
                End If
            End If
            Return True
        End If

        If upgrade Then
            If Not exists Then
                Throw New Exception(String.Format("Database [{0}] does not exist.", CSB.DatabaseName))
            End If
            If [empty] Then
                Throw New Exception(String.Format("Database [{0}] is empty.", CSB.DatabaseName))
            End If
            Return False
        End If

        If exists Then
            If Not Quiet Then
                Console.WriteLine()
                Log.InfoFormat("Database [{0}] already exists.", CSB.DatabaseName)
            End If
            Return [empty]
        End If

        If Not Quiet Then
            Console.WriteLine()
            Log.InfoFormat("Database [{0}] does not exist.", CSB.DatabaseName)
        End If

        If Not HasCreateAnyDatabase() Then
            Throw New Exception("The server permission 'CREATE ANY DATABASE' is required.")
        End If

        Return True
    End Function

#Region " Install "

    Private Shared Sub TryInstallDatabase(clp As YACLParser, exists As Boolean)
        If Not Quiet Then
            LogInstallWarnings()

            Console.WriteLine()
            If exists Then
                Console.Write("Install database objects (y/n)? ")
            Else
                Console.Write("Install new database (y/n)? ")
            End If

            If Not Command.Confirm() Then
                LogAbort("Install aborted by user.")
                Return
            End If
        End If

        Dim except As Exception = Nothing
        ' The nodrop switch turns off the cleanup of a partly created database.
        Dim drop = Not clp("nodrop")

        Try
            InstallDatabase(exists)
        Catch ex As Exception
            except = LogException(ex, "Failed to install database.")
        End Try

        ' Cleanup applies only when this run created the database, so a database that existed
        ' beforehand is never dropped here.
        If except IsNot Nothing AndAlso Not exists Then
            If drop AndAlso DatabaseExists() Then
                If Not Quiet Then
                    Console.WriteLine()
                    Console.Write("Drop partially installed database (y/n)? ")
                    drop = Command.Confirm()
                End If
                If drop Then
                    Console.WriteLine()
                    Log.InfoFormat("Dropping database [{0}] ...", CSB.DatabaseName)
                    ' The target's pooled connections are released first so they do not hold the
                    ' database open, and the drop then goes through the master connection.
                    TargetDAL.Shutdown()
                    MasterDAL.DropDatabase(CSB.DatabaseName)
                End If
            End If
        End If
    End Sub

    Private Shared Sub InstallDatabase(exists As Boolean)

        Console.WriteLine()
        Log.InfoFormat("Installing database [{0}] ...", CSB.DatabaseName)
        Console.WriteLine()
        If Not exists Then
            ' The database is created before TargetDAL.Init, so it already exists when the session
            ' factory is set up for it.
            MasterDAL.CreateDatabase(CSB.DatabaseName)
        End If
        TargetDAL.Init()

        Using [session] As New CoreSession()

            ' install & update objects ...
            For Each obj In Objects
                ' Every object is installed in list order, tasks included, unlike the upgrade
                ' path, which splits them into two passes.
                obj.Install(TargetDAL, False)
            Next

            ' install themes ...
            TargetDAL.ExecuteScript("InstallThemes")

            ' insert/update any seeded data ...
            TargetDAL.ExecuteScript("Data", True)

            ' add/update check constraints ...
            TargetDAL.ExecuteScript("CheckConstraints")

            ' set database version ...
            SetDatabaseVersion()

        End Using

        Console.WriteLine()
        Log.InfoFormat("Database [{0}] successfully installed.", CSB.DatabaseName)
    End Sub

#End Region

#Region " Upgrade "

    Private Shared Sub TryUpgradeDatabase(clp As YACLParser)
        ' A rejected or already current version ends the upgrade before any prompt or backup.
        If Not CheckDatabaseVersion() Then Return

        Dim backup = clp("backup")
        Dim backupName As String = Nothing

        If Not Quiet Then
            LogUpgradeWarnings()

            Console.WriteLine()
            Console.Write("Upgrade existing database (y/n)? ")
            If Not Command.Confirm() Then
                LogAbort("Upgrade aborted by user.")
                Return
            End If

            Console.WriteLine()
            Console.Write("Backup database before upgrade (y/n)? ")
            ' In interactive mode, the answer to this prompt replaces the backup switch.
            backup = Command.Confirm()
        End If

        If backup Then

            ' check backup prereqs ...
            If Not HasDatabaseBackup() Then
                backup = False
                Console.WriteLine()
                Log.WarnFormat("The database permission 'BACKUP DATABASE' is required.")
            End If
            If Not HasRegistryRead() Then
                backup = False
                Console.WriteLine()
                Log.WarnFormat("The 'EXECUTE' permission on the 'xp_instance_regread' procedure is required.")
            End If
            ' Both backup permission checks run before this test, so every missing permission is
            ' reported at once.
            If Not backup Then
                Throw New Exception("Unable to continue: Lack of permissions to backup the database.")
            End If

            ' check restore prereqs ...
            If Not (IsDbOwner() OrElse IsDbCreator() OrElse IsSysAdmin()) Then
                backup = False
                Console.WriteLine()
                Log.WarnFormat("The current user must be a member of the 'db_owner' role to restore the database.")
            End If
            If Not backup Then
                Throw New Exception("Unable to continue: Lack of permissions to restore the database.")
            End If

            Console.WriteLine()
            Log.InfoFormat("Backing up database [{0}] ...", CSB.DatabaseName)
            Try
                backupName = BackupDatabase()
            Catch ex As Exception
                LogException(ex, "Failed to backup database.")
                ' A failed backup stops the run before anything in the database has been changed.
                Return
            End Try
        End If

        Dim except As Exception = Nothing
        ' A restore is possible only when a backup was taken, and the norestore switch turns it
        ' off.
        Dim restore = backup AndAlso Not clp("norestore")

        Try
            UpgradeDatabase()
        Catch ex As Exception
            except = LogException(ex, "Failed to upgrade database.")
        End Try

        If except IsNot Nothing Then
            If restore Then
                If Not Quiet Then
                    Console.WriteLine()
                    Console.Write("Restore database backup (y/n)? ")
                    restore = Command.Confirm()
                End If
                If restore Then
                    Console.WriteLine()
                    Log.InfoFormat("Restoring database [{0}] ...", CSB.DatabaseName)
                    ' shutdown the target connection pool ...
                    TargetDAL.Shutdown()
                    Try
                        ' backupName is the value returned by BackupDatabase above; this branch is
                        ' reached only after that call succeeded.
                        RestoreDatabase(backupName)
                    Catch ex As Exception
                        LogException(ex, "Failed to restore database.")
                        Return
                    End Try
                    Console.WriteLine()
                    Log.InfoFormat("Database [{0}] successfully restored.", CSB.DatabaseName)
                End If
            End If
        End If

    End Sub

    Private Shared Sub UpgradeDatabase()
        Console.WriteLine()
        Log.InfoFormat("Upgrading database [{0}] ...", CSB.DatabaseName)
        Console.WriteLine()

        ' These two scripts run over plain connections before TargetDAL.Init and before any
        ' session is opened.
        TargetDAL.ExecuteScript("Prerequisites")
        TargetDAL.ExecuteScript("BeforeUpgrade")

        TargetDAL.Init()

        Using [session] As New CoreSession()

            DbxRename.RenameObjects()

            ' The existing-object map is loaded after the renames, and the same map serves both
            ' upgrade passes below.
            Dim existing = ObjectInfo.LoadInfoMap()

            ' upgrade table & view objects ...
            UpgradeObjects(existing, False)

            ' install themes ...
            TargetDAL.ExecuteScript("UpgradeThemes")

            ' insert/update any seeded data ...
            TargetDAL.ExecuteScript("Data", True)

            ' add/update check constraints ...
            TargetDAL.ExecuteScript("CheckConstraints")

            ' upgrade procedure, function & trigger objects ...
            UpgradeObjects(existing, True)

            TargetDAL.ExecuteScript("AfterUpgrade")

            SetDatabaseVersion()

        End Using

        Console.WriteLine()
        Log.InfoFormat("Database [{0}] successfully upgraded.", CSB.DatabaseName)
    End Sub

    Private Shared Sub UpgradeObjects(map As ObjectInfoMap, tasks As Boolean)
        ' Non-task objects are upgraded before the scripts and task objects after them. An object
        ' whose Name is in the map is upgraded with its stored info; any other object is
        ' installed.
        Dim qry = From o In Objects Where o.IsTask = tasks
        For Each obj In qry
            Dim info As ObjectInfo = Nothing
            If map.TryGetValue(obj.Name, info) Then
                obj.Upgrade(TargetDAL, info)
            Else
                obj.Install(TargetDAL, True)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' A blank version, or one outside the range from VER_MIN_DBX to GetMaxVersion, sets exit code
    ''' 3 and stops the upgrade. For example, a database at 5.2.9 is rejected as below the minimum.
    ''' </summary>
    Private Shared Function CheckDatabaseVersion() As Boolean
        Dim dbv = TargetDAL.GetDatabaseVersion()
        If String.IsNullOrWhiteSpace(dbv) Then
            Console.WriteLine()
            Log.Error("Cannot determine database version.")
            Log.ErrorFormat("[{0}] may not be a valid {1} database.", CSB.DatabaseName, GetProductName())
            Environment.ExitCode = 3
            Return False
        End If

        Dim ver As Version = ToVersion(dbv)
        Dim max As Version = GetMaxVersion()

        Console.WriteLine()
        Log.InfoFormat("Current database version: {0}", ver)

        If ver < VER_MIN_DBX OrElse ver > max Then
            Console.WriteLine()
            Log.ErrorFormat("Database version {0} is not supported.", ver)
            Console.WriteLine()
            If ver < VER_MIN_DBX Then
                Log.ErrorFormat("Must be at least version {0} to upgrade.", VER_MIN_DBX)
            Else
                Log.Error("You may need to use a newer version of this tool.")
            End If
            Environment.ExitCode = 3
            Return False
        End If

        ' A database already at the current version stops without an error code, unless that
        ' version also equals the base version, in which case the upgrade runs again.
        If ver = GetVersion() AndAlso ver <> GetBaseVersion() Then
            Console.WriteLine()
            Log.Warn("The database is already up to date.")
            Return False
        End If

        FromVersion = ver
        Return True
    End Function

    Private Shared Sub LogInstallWarnings()
        ' The header is printed once, before the first warning, and nothing is printed when no
        ' object's install task has a warning.
        Dim warned = False

        For Each obj In Objects
            If String.IsNullOrWhiteSpace(obj.InstallTask.Warn) Then Continue For

            If Not warned Then
                warned = True
                Console.WriteLine()
                Console.WriteLine("Please review the following warnings:")
                Console.WriteLine()
            End If

            Log.WarnFormat("{0} {1}: {2}", obj.Type, obj.Name, obj.InstallTask.Warn)
        Next
    End Sub

    Private Shared Sub LogUpgradeWarnings()
        ' Warnings from every upgrade task of every object share one header, printed only if at
        ' least one warning exists.
        Dim warned = False

        For Each obj In Objects
            For Each t In obj.UpgradeTasks
                If String.IsNullOrWhiteSpace(t.Warn) Then Continue For

                If Not warned Then
                    warned = True
                    Console.WriteLine()
                    Console.WriteLine("Please review the following warnings:")
                    Console.WriteLine()
                End If

                Log.WarnFormat("{0} {1}: {2}", obj.Type, obj.Name, t.Warn)
            Next
        Next
    End Sub

End Class
