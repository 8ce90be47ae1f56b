' Manages named expressions and their assignment to explorer folders through service operations
' that create, load, rename, edit, delete, list and assign them. Most operations open a
' CoreSession and CoreTransaction together, use the private Load helpers that turn a missing
' object into a ServiceException, and map domain objects to DTOs with the Convert overloads.
' Before any create or save, Validate checks the DTO fields in order. It then parses the text
' through GetExpression and compares the expression's tag references with the cached tag set in
' GetUndefined. Deletion first runs CheckReferences, which opens its own session, unless the
' request is confirmed, and then hands the work to a background task.
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Tags
Imports LorroZa.Server.Services.DataTasks
Imports LorroZa.Services.Tags

Namespace Services.Tags

    Friend NotInheritable Class ExpressionService
        Inherits ServiceBase(Of LorroZa.Services.Tags.IExpressionService, ExpressionService)
        Implements LorroZa.Services.Tags.IExpressionService

#Region " Public Methods "

        <ServiceOperation()>
        Friend Function AddExpression(ByVal src As ExpressionDTO) As Sydatra.Services.ServiceResponse(Of Guid?) _
            Implements LorroZa.Services.Tags.IExpressionService.AddExpression

            ' The name check and the Persist call share one session and transaction. A new object
            ' must be persisted explicitly, and its Id is returned as the response value.
            Using cs As New CoreSession,
                  ct As New CoreTransaction

                Validate(src)

                ' Uniqueness is checked only after Validate has accepted the name, so an empty or
                ' over-long name reports that problem and not a duplicate.
                If NamedExpression.Exists(src.Name) Then
                    Throw New ServiceException(ErrorNumber.ValidationError, "Name must be unique.")
                Else
                    Dim expr As New NamedExpression(src.Name, src.Description, src.Text)
                    expr.Persist()

                    Return New Sydatra.Services.ServiceResponse(Of Guid?)(expr.Id)
                End If
            End Using
        End Function

        <ServiceOperation()>
        Friend Function DeleteExpressions(ByVal req As LorroZa.Services.Tags.DeleteRequest) As Sydatra.Services.ServiceResponse(Of Guid?) _
            Implements LorroZa.Services.Tags.IExpressionService.DeleteExpressions

            ' An unconfirmed request fails with ObjectInUse if any target is referenced. A
            ' confirmed request skips the check, so callers confirm after showing the user the
            ' names listed in the exception tag.
            If Not req.Confirmed Then
                CheckReferences(req.TargetIDs)
            End If

            ' The response carries the ID of the started task, not the ID of any deleted
            ' expression. This method opens no session of its own.
            Dim taskID = DeleteExpressionsTask.Run(req)

            Return New Sydatra.Services.ServiceResponse(Of Guid?)(taskID)
        End Function

        <ServiceOperation()>
        Friend Function LoadExpression(ByVal expID As Guid) As Sydatra.Services.ServiceResponse(Of ExpressionDTO) _
            Implements LorroZa.Services.Tags.IExpressionService.LoadExpression

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                ' Load throws ObjectNotFoundError for an unknown ID, so Convert never receives
                ' Nothing.
                Dim dto = Convert(Load(expID))

                Return New Sydatra.Services.ServiceResponse(Of ExpressionDTO)(dto)

            End Using
        End Function

        <ServiceOperation()>
        Friend Function LoadExpression(ByVal name As String) As Sydatra.Services.ServiceResponse(Of ExpressionDTO) _
            Implements LorroZa.Services.Tags.IExpressionService.LoadExpression

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                Dim dto = Convert(Load(name))

                Return New Sydatra.Services.ServiceResponse(Of ExpressionDTO)(dto)

            End Using
        End Function

        <ServiceOperation()>
        Friend Function SaveExpression(ByVal src As ExpressionDTO) As Sydatra.Services.ServiceResponse _
            Implements LorroZa.Services.Tags.IExpressionService.SaveExpression

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                Validate(src)

                ' A DTO whose ID is Nothing fails here with the Nullable
                ' InvalidOperationException, before any lookup runs.
                Dim id = src.ID.Value
                Dim dest = Load(id)
                ' The uniqueness check runs only when the name differs ignoring case, because
                ' otherwise Exists would find the expression being edited. A name that differs
                ' only in case counts as unchanged and is not assigned.
                If Not String.Equals(src.Name, dest.Name, StringComparison.OrdinalIgnoreCase) Then
                    If NamedExpression.Exists(src.Name) Then
                        Throw New ServiceException(ErrorNumber.ValidationError, "Name must be unique.")
                    Else
                        dest.Name = src.Name
                    End If
                End If

                ' Description and Text are copied without comparison. Unlike AddExpression, no
                ' Persist call is made on the loaded object.
                dest.Description = src.Description
                dest.Text = src.Text

                Return Sydatra.Services.ServiceResponse.OK

            End Using
        End Function

        <ServiceOperation()>
        Friend Function GetAllFolderExpressions(ByVal entTypeID As Integer) As Sydatra.Services.ServiceResponse(Of FolderExpressionCollection) _
            Implements LorroZa.Services.Tags.IExpressionService.GetAllFolderExpressions

            ' The collection is created outside the Using block, so it holds only DTOs and is
            ' returned after the session is disposed.
            Dim result = New FolderExpressionCollection

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                Dim entType = LoadEntityType(entTypeID)

                ' The root folder itself is not added, only every descendant, flattened by
                ' AddFolders.
                AddFolders(result, entType.RootFolder)

            End Using

            Return New Sydatra.Services.ServiceResponse(Of FolderExpressionCollection)(result)

        End Function

        <ServiceOperation()>
        Friend Function GetFolderExpressions(ByVal entTypeID As Integer, ByVal parentID As Integer?) _
            As Sydatra.Services.ServiceResponse(Of FolderExpressionCollection) _
            Implements LorroZa.Services.Tags.IExpressionService.GetFolderExpressions

            Dim result = New FolderExpressionCollection

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                Dim folder As ExplorerFolder = Nothing

                ' When parentID is given, entTypeID is not used and the folder must exist
                ' (FolderNotFoundError). Otherwise the entity type's root is used. Only direct
                ' children are returned, and each DTO's HasChildren lets a caller fetch the next
                ' level on demand.
                If parentID.HasValue Then
                    folder = LoadFolder(parentID.Value)
                Else
                    Dim entType = LoadEntityType(entTypeID)
                    folder = entType.RootFolder
                End If

                For Each child In folder.Children
                    result.Add(Convert(child))
                Next

            End Using

            Return New Sydatra.Services.ServiceResponse(Of FolderExpressionCollection)(result)

        End Function

        <ServiceOperation()>
        Friend Function AssignExpressions(ByVal req As ExpressionAssignmentCollection) As Sydatra.Services.ServiceResponse _
            Implements LorroZa.Services.Tags.IExpressionService.AssignExpressions

            Using cs As New CoreSession,
                  ct As New CoreTransaction

                ' A Nothing ExpressionID clears the folder's expression. An unknown expression ID
                ' throws and stops the loop. An unknown folder ID is skipped without error.
                For Each src In req
                    Dim expression As NamedExpression = Nothing
                    If src.ExpressionID.HasValue Then
                        expression = Load(src.ExpressionID.Value)
                    End If

                    Dim folder = ExplorerFolder.Load(src.FolderID)
                    If folder IsNot Nothing Then
                        folder.Expression = expression
                    End If
                Next

            End Using

            Return Sydatra.Services.ServiceResponse.OK

        End Function

#End Region

#Region " Private Members "

        Private Shared Sub AddFolders(ByVal folders As FolderExpressionCollection,
                                      ByVal parent As ExplorerFolder)

            ' Pre-order depth-first traversal. If the root has children A (with child A1) and B,
            ' the collection receives A, A1, B.
            For Each folder In parent.Children
                folders.Add(Convert(folder))
                AddFolders(folders, folder)
            Next

        End Sub

        Private Shared Function Convert(ByVal src As ExplorerFolder) As FolderExpressionDTO
            ' IsTab is reported only when the folder is flagged as a tab and its parent's form is
            ' a TabbedForm. The null-conditional covers a folder with no parent.
            Dim isTab = False
            If src.IsTab Then
                If src.Parent?.Form IsNot Nothing Then
                    isTab = TypeOf (src.Parent.Form) Is TabbedForm
                End If
            End If

            ' ParentID is Nothing for a folder without a parent. ExpressionID and ExpressionName
            ' are Nothing when no expression is assigned.
            Return New FolderExpressionDTO() With {
                .FolderID = src.Id,
                .FolderIcon = src.Icon,
                .FolderName = src.Name,
                .ParentID = src.Parent?.Id,
                .HasChildren = src.Children.Count > 0,
                .IsTab = isTab,
                .ExpressionID = src.Expression?.Id,
                .ExpressionName = src.Expression?.Name
            }
        End Function

        Private Shared Function Convert(ByVal src As NamedExpression) As ExpressionDTO
            Return New ExpressionDTO() With {
                .ID = src.Id,
                .Name = src.Name,
                .Description = src.Description,
                .Text = src.Text,
                .CreatedBy = src.CreatedBy,
                .CreatedDate = src.CreatedDate,
                .ChangedBy = src.ChangedBy,
                .ChangedDate = src.ChangedDate
            }
        End Function

        ''' <summary>
        ''' Both Load overloads convert a Nothing result into ObjectNotFoundError, so callers need
        ''' no null check.
        ''' </summary>
        Private Shared Function Load(ByVal expID As Guid) As NamedExpression
            Dim src = NamedExpression.Load(expID)
            If src Is Nothing Then
                Throw New ServiceException(ErrorNumber.ObjectNotFoundError,
                                           "Expression not found.")
            Else
                Return src
            End If
        End Function

        Private Shared Function Load(ByVal name As String) As NamedExpression
            Dim src = NamedExpression.Load(name)
            If src Is Nothing Then
                Throw New ServiceException(ErrorNumber.ObjectNotFoundError,
                                           "Expression not found.")
            Else
                Return src
            End If
        End Function

        ''' <summary>
        ''' The value passed to EntityType.Load is the entity type ID supplied by the caller. A
        ''' missing type raises EntityTypeNotFound.
        ''' </summary>
        Private Shared Function LoadEntityType(ByVal folderID As Integer) As EntityType
            Dim result = EntityType.Load(folderID)
            If result Is Nothing Then
                Throw New ServiceException(ErrorNumber.EntityTypeNotFound,
                                           "Entity Type not found.")
            Else
                Return result
            End If
        End Function

        Private Shared Function LoadFolder(ByVal folderID As Integer) As ExplorerFolder
            Dim result = ExplorerFolder.Load(folderID)
            If result Is Nothing Then
                Throw New ServiceException(ErrorNumber.FolderNotFoundError,
                                           "Folder not found.")
            Else
                Return result
            End If
        End Function

        ''' <summary>
        ''' Collects the names of expressions referenced by any explorer folder or process decision.
        ''' A referenced ID whose expression no longer loads adds no name and does not cause the
        ''' exception. For example, if Cost and Price are both referenced, the tag reads "Cost,
        ''' Price".
        ''' </summary>
        Private Shared Sub CheckReferences(ByVal ids As Sydatra.Services.Collections.GuidCollection)
            Dim names As New List(Of String)

            Using cs As New CoreSession,
              ct As New CoreTransaction

                For Each exprId In ids
                    If ExplorerFolder.IsExpressionReferenced(exprId) OrElse
                       ProcessDecision.IsExpressionReferenced(exprId) Then
                        Dim expr = NamedExpression.Load(exprId)
                        If expr IsNot Nothing Then
                            names.Add(expr.Name)
                        End If
                    End If
                Next
            End Using

            If names.Count > 0 Then
                Throw New ServiceException(ErrorNumber.ObjectInUse,
                                           "One or more of the Expressions is currently in use.").AddTag(
                                           "Expressions", String.Join(", ", names))
            End If
        End Sub

        ''' <summary>
        ''' Checks run in order and the first failure throws. For example, a 51-character name fails
        ''' the length check before the pattern is tested. Description is limited to 1000 characters
        ''' only when it is not blank. Parsing and the tag check run last, so they only see a valid
        ''' name and non-blank text.
        ''' </summary>
        Private Shared Sub Validate(ByVal src As ExpressionDTO)
            If String.IsNullOrWhiteSpace(src.Name) Then
                Throw New ServiceException(ErrorNumber.ValidationError, "Name is required.")
            ElseIf src.Name.Length > 50 Then
                Throw New ServiceException(ErrorNumber.ValidationError, "Name must be 50 characters or less.")
            ElseIf Not LorroZa.Core.Tags.Tag.Pattern.IsMatch(src.Name) Then
                Throw New ServiceException(ErrorNumber.ValidationError, LorroZa.Core.Tags.Tag.Pattern.GetMessage("Name"))
            ElseIf Not String.IsNullOrWhiteSpace(src.Description) AndAlso src.Description.Length > 1000 Then
                Throw New ServiceException(ErrorNumber.StringTooLong, "Description must be 1000 characters or less.")
            ElseIf String.IsNullOrWhiteSpace(src.Text) Then
                Throw New ServiceException(ErrorNumber.ExpressionError, "text is required.")
            Else
                Dim undef = GetUndefined(GetExpression(src.Text))
                If undef.Count > 0 Then
                    ' The undefined tag names are sorted so the message lists them in a stable
                    ' order.
                    Throw New ServiceException(ErrorNumber.ExpressionError, "References undefined tags.").AddTag(
                                               "Tags", String.Join(", ", undef.OrderBy(Function(n) n)))
                End If
            End If
        End Sub

        Private Shared Function GetExpression(ByVal text As String) As Expression
            ' Only SyntaxException is translated, into ExpressionError carrying the parser's
            ' message. Other exceptions propagate unchanged.
            Try
                Return ExpressionCache.GetExpression(text)
            Catch ex As SyntaxException
                Throw New ServiceException(ErrorNumber.ExpressionError, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns each tag referenced by the expression that is absent from TagCache. For example,
        ''' text referencing A and B when only A is defined yields B.
        ''' </summary>
        Private Shared Function GetUndefined(ByVal expr As Expression) As TagSet
            Dim result As New TagSet
            Dim tags = TagCache.GetTags

            For Each tag In expr.References
                If Not tags.Contains(tag) Then
                    result.Add(tag)
                End If
            Next

            Return result
        End Function

#End Region

    End Class

End Namespace
