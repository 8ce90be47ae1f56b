Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression

Imports Sydatra
Imports Sydatra.Core
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports Sydatra.Logging
Imports Sydatra.Data

Imports LorroZa.Core.Rules

Namespace Services.Rules

    ''' <summary>
    ''' Imports a zip of .rules files. Each entry sits at the root or one folder deep, and that
    ''' folder becomes the script's category.
    ''' </summary>
    Friend NotInheritable Class UnPackTask
        Inherits ServiceTask

#Region " Declarations "

        Private Shared ReadOnly IgnoredDirectories As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"__MACOSX"}

        ''' <summary>
        ''' Path.GetExtension(".DS_Store") returns ".DS_Store", so the whole file name is matched
        ''' here as an extension.
        ''' </summary>
        Private Shared ReadOnly IgnoredExtensions As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".DS_Store"}

        'Keeps track of all scripts that were unpacked
        Private ReadOnly Scripts As List(Of ScriptEntry) = New List(Of ScriptEntry)()

        'Keeps track of all script names encountered in the .zip:
        'two scripts MUST NOT match, i.e. they have to be unique
        Private ReadOnly ScriptNames As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#End Region ' Declarations

#Region " Constructors "

        Private Sub New(req As ImportRequest)
            MyBase.New()
            Request = req
        End Sub

#End Region ' Constructors

#Region " Properties "

        Private ReadOnly Request As ImportRequest

#End Region ' Properties

#Region " Methods "

        Friend Shared Function Run(req As ImportRequest) As TaskDTO
            Dim task As New UnPackTask(req)
            task.RunTask(AddressOf task.UnPackProc, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub UnPackProc(taskState As Object)

            SetInfo("Unpacking rule scripts ...")

            ' Four steps: unpack, flush, validate, and clear the reference cache.
            AddSteps(4)

            Using tx As New DataSession()
                ' Every script is persisted and flushed before any is compiled, so scripts that
                ' refer to others in the same package can resolve them.
                UnPackScripts()
                NextStep(1)

                'CONSIDER: remove flush
                CurrentSession.Flush()
                NextStep(1)

                'Validate each Script
                ValidateScripts()
                NextStep(1)
            End Using

            ' may refer to the scripts that are being modified
            ScriptReferenceCache.Instance.Clear()

            NextStep(1)

        End Sub

        Private Sub UnPackScripts()

            'CONSIDER: This could probably be converted to a Stream and eliminate the temp .zip file in Upload Controller

            'OPEN/DISPOSE: The package zip file
            Using zipPackageFile As FileStream = File.Open(Request.FilePath, FileMode.Open, FileAccess.Read)
                'OPEN/DISPOSE: The package as a zip archive reader
                Using package As ZipArchive = New ZipArchive(zipPackageFile, ZipArchiveMode.Read)
                    For Each entry As ZipArchiveEntry In package.Entries

                        Dim scriptEntry As ScriptEntry = UnPackScript(entry)

                        If scriptEntry IsNot Nothing Then
                            'Get or Create a new instance of Script using the DB Session
                            Dim script As RuleScript = RuleScript.Load(scriptEntry.Name)

                            If script Is Nothing Then
                                script = New RuleScript(scriptEntry.Name)
                            End If
                            ' Built-in scripts keep their existing category, but their content is
                            ' still overwritten.
                            If Not script.IsBuiltIn Then
                                script.Category = scriptEntry.Category
                            End If

                            'Set the content and persist
                            script.SetStringContent(scriptEntry.Content)
                            script.Persist()

                            'Assign the script and drop the content from memory since 
                            'we will no longer need it.
                            scriptEntry.Script = script
                            ' ValidateScripts reads the content back from the script, so the copy
                            ' held by the entry is no longer needed.
                            scriptEntry.Content = Nothing
                            'This list is used when validating each script.
                            Scripts.Add(scriptEntry)
                        End If

                    Next
                End Using
            End Using

        End Sub

        Private Function UnPackScript(src As ZipArchiveEntry) As ScriptEntry

            ' Directory entries have an empty Name and are skipped.
            If String.IsNullOrWhiteSpace(src.Name) Then
                Return Nothing
            End If

            SetAction("Unpacking {0}", src.FullName)

            ' "Sales/Lead.rules" gives the category "Sales", and "Lead.rules" gives Nothing.
            ' "Sales/Leads/Lead.rules" gives "Sales\Leads", which has two segments and is rejected
            ' below.
            Dim category As String = Path.GetDirectoryName(src.FullName)
            If String.IsNullOrWhiteSpace(category) Then
                category = Nothing
            Else
                Dim segments() As String = category.Split(Path.DirectorySeparatorChar)
                ' Only the first segment is checked, so anything under __MACOSX at any depth is
                ' skipped before the depth check.
                If IgnoredDirectories.Contains(segments(0)) Then
                    If Log.IsDebugEnabled Then
                        Log.DebugFormat("Ignored Directory: [{0}]", src.FullName)
                    End If
                    Return Nothing
                End If
                If segments.Length > 1 Then
                   FailTask(My.Resources.RULE_PACKAGE_INVALID_FOLDER, category)
                End If
            End If

            Dim ext As String = Path.GetExtension(src.Name)
            If IgnoredExtensions.Contains(ext) Then
                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Ignored Extension: [{0}]", src.FullName)
                End If
                Return Nothing
            ElseIf Not String.Equals(ext, ".rules") Then
                FailTask(My.Resources.RULE_PACKAGE_INVALID_EXTENSION, src.FullName)
            End If

            Dim name As String = Path.GetFileNameWithoutExtension(src.Name)
            ' The category is ignored here and case is not, so "A/Lead.rules" and "B/lead.rules"
            ' count as duplicates.
            If Not ScriptNames.Add(name) Then
                FailTask(My.Resources.RULE_PACKAGE_DUPLICATE_NAME, name)
            End If

            Return New ScriptEntry(src.FullName, category, name) With {
                .Content = UnPackContent(src)
            }

        End Function

        Private Shared Function UnPackContent(src As ZipArchiveEntry) As String
            'OPEN/DISPOSE: the file meta data
            Using dataStream As Stream = src.Open()
                'OPEN/DISPOSE: memory stream
                Using dataMemoryStream As New MemoryStream()
                    dataStream.CopyTo(dataMemoryStream)
                    Return TextEncoding.UTF8.GetString(dataMemoryStream.ToArray())
                End Using
            End Using
        End Function

        Private Sub ValidateScripts()

            'Ensure we have a fresh cache so we dont cache a stale script
            RuleSetCache.Instance.Clear()

            'NOTES:
            'ValidateScripts expects that we have already saved each script so Dependencies can be reolved
            'Dependencies may be scripts included in the same package (other new scripts) or scripts already on the server.

            For Each entry As ScriptEntry In Scripts

                Dim script As RuleScript = entry.Script
                ' The reference is cleared as each entry is processed, so the list does not keep
                ' every loaded script alive.
                entry.Script = Nothing

                'Ignore a Script with No Content (these should not exist ?? though)

                If script.HasContent Then
                    Try
                        Dim content As String = script.GetStringContent()
                        Dim source As New Sydatra.Rules.RuleSource(script.Id, script.Name, content)
                        ' The rule set is compiled from the content as unpacked. Only the stored
                        ' content is formatted afterwards.
                        Dim ruleSet As Sydatra.Rules.RuleSet = EntityRuleEngine.Instance.Compile(source, Nothing)

                        'Normalize the Content so the output document doesnt vary
                        script.SetStringContent(ScriptFormatter.Format(content, False, False, False))

                        'Update the Script Cache
                        RuleSetCache.Instance.Update(script, ruleSet)

                    Catch ex As Sydatra.Rules.RuleException
                        'Ensure we have a fresh cache so we dont cache a stale script
                        RuleSetCache.Instance.Clear()
                        Dim error1 As TaskMessageDTO = CreateError(ex.Message)
                        For Each pair As KeyValuePair(Of String, Object) In ex.Tags
                            error1.AddError("{0} = {1}", pair.Key, pair.Value)
                        Next
                        AddMessage(error1)
                        FailTask("Failed to validate rules.")
                    Catch ex As System.Exception
                        RuleSetCache.Instance.Clear()
                        Log.Error("Failed to validate rules.", ex)
                        FailTask(ex.Message)
                    End Try
                End If
            Next
        End Sub

#End Region ' Methods

#Region " ScriptEntry "

        Private NotInheritable Class ScriptEntry

            Friend Sub New(path As String, category As String, name As String)
                Me.Path = path
                Me.Category = category
                Me.Name = name
            End Sub

#Region " Properties "

            Friend Property Path As String

            'Category is nothing or a category
            Friend Property Category As String

            'Name is Name without extension
            Friend Property Name As String

            Friend Property Content As String

            Friend Property Script As RuleScript

#End Region ' Properties

        End Class

#End Region ' ScriptEntry

    End Class

End Namespace
