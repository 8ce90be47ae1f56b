' View model for favorites lists, together with shared helpers that list, create, fill and delete
' them. Instances copy ID and Name from a FavoriteList. The shared methods load or persist lists,
' and the dialog and page models call them.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Core.Validation
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports Sydatra.Core
Imports LorroZa.Core.Definitions
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Models.Common
Imports LorroZa.Core.Personalization
Imports LorroZa.Web

Namespace Personalization
    Public Class FavoriteListModel
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the list by id and passes it to the list constructor, which reports a missing list
        ''' as a rule violation.
        ''' </summary>
        Public Sub New(id As Integer)
            Me.New(PersistableBase(Of FavoriteList, Integer).Load(id))
        End Sub

        Public Sub New(list As FavoriteList)
            If list IsNot Nothing Then
                Me.ID = list.ID
                Me.Name = list.Name
            Else
                RuleViolationManager.Throw("The favorites list does not exist.")
            End If
        End Sub

        Public ReadOnly Property Icon As String
            Get
                Return "WINDOW_STAR.PNG"
            End Get
        End Property

        <Required()>
        <StringLength(50)>
        Public Property Name As String

        Public Property ID As Integer?

        ''' <summary>
        ''' Includes only the lists that FavoriteList.List returns for the current user.
        ''' </summary>
        Public Shared Function List() As List(Of FavoriteListModel)
            Dim lists As New List(Of FavoriteListModel)
            For Each fr In FavoriteList.List(User.GetCurrentUser)
                lists.Add(New FavoriteListModel(fr))
            Next

            Return lists
        End Function

        ''' <summary>
        ''' Persists the new list first so it has an Id; Add then reloads it by that Id to append
        ''' the entities. Passing no ids creates an empty list.
        ''' </summary>
        Public Shared Function Create(name As String, Optional entityIds As List(Of Integer) = Nothing) As FavoriteListModel
            Dim folder As New FavoriteList(name)
            folder.Persist()

            Add(folder.Id, entityIds)

            Return New FavoriteListModel(folder)
        End Function

        Public Shared Sub Add(listId As Integer, entityIds As List(Of Integer))
            Dim list = PersistableBase(Of FavoriteList, Integer).Load(listId)

            ' A missing list or Nothing ids turn this into a silent no-op. Ids are passed to
            ' Items.Add as given, duplicates included.
            If list IsNot Nothing AndAlso entityIds IsNot Nothing Then
                For Each id As Integer In entityIds
                    list.Items.Add(id)
                Next
            End If
        End Sub

        Public Shared Sub Delete(listId As Integer)
            PersistableBase(Of FavoriteList, Integer).Load(listId).Delete()
        End Sub

    End Class

End Namespace
