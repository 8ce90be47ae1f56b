' Adds an event record to an entity when a rule runs. For each of category, action and message,
' the constructor decides whether the value comes from a term evaluated on each run or from a
' literal read once from the node. The three Get helpers then return whichever source was set.
' Execute resolves the entity through EntityContext, trims the three values and passes them with
' the entity's id to EntityEvent.Create, and the nested factory binds the rule name to this class.
Imports LorroZa.Core.Events
Imports LorroZa.Core.Rules.Internals
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules.Internals

Namespace Library

    '''<summary>
    ''' ent-event-add(category | action, message, depth) - Creates a new entity event
    '''</summary>
    Friend NotInheritable Class EntityAddEvent
        Inherits ActionBase

        Private ReadOnly Action As String
        Private ReadOnly ActionTerm As Sydatra.Rules.Internals.Term
        Private ReadOnly Category As String
        Private ReadOnly CategoryTerm As Sydatra.Rules.Internals.Term
        Private ReadOnly Message As String
        Private ReadOnly MessageTerm As Sydatra.Rules.Internals.Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' Terms are looked up first, and a literal is read only when no term is present, so
            ' exactly one field of each pair is ever set. Category falls back to "Entity" when
            ' neither a term nor a literal is given.
            CategoryTerm = node.GetTerm("category", False)

            ActionTerm = node.GetTerm("action", False)
            MessageTerm = node.GetTerm("message", False)

            If CategoryTerm Is Nothing Then
                Category = node.GetString("category", "Entity")
            End If

            If ActionTerm Is Nothing Then
                Action = node.GetString("action")
            End If

            If MessageTerm Is Nothing Then
                Message = node.GetString("message")
            End If
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control

            ' The context must be an EntityContext; any other context type makes CType throw
            ' InvalidCastException.
            Dim ent As EntityBase = CType(ctx, EntityContext).GetEntity(Node)

            If ent IsNot Nothing Then

                ' Example: with no category given, action "Created" and message "Added file", the
                ' call below becomes Create(ent.Id, "Entity", "Created", "Added file").
                Dim eventCategory As String = GetCategory(ctx).TrimOrNull
                Dim eventAction As String = GetAction(ctx).TrimOrNull
                Dim eventMessage As String = GetMessage(ctx).TrimOrNull

                ' Any value left as Nothing skips the event without an error; the action still
                ' returns Continue.
                If eventCategory Is Nothing OrElse eventAction Is Nothing OrElse eventMessage Is Nothing Then Return Control.Continue

                EntityEvent.Create(ent.Id, eventCategory, eventAction, eventMessage)

            End If

            ' Continue is returned on every path, including when no entity is found.
            Return Control.Continue
        End Function

        ''' <summary>
        ''' A term, when present, wins over the literal, and its value is recomputed against the
        ''' current context on every run.
        ''' </summary>
        Private Function GetAction(ByVal ctx As Sydatra.Rules.Context) As String
            If ActionTerm Is Nothing Then Return Action

            Return ActionTerm.GetString(ctx)
        End Function

        Private Function GetCategory(ByVal ctx As Sydatra.Rules.Context) As String
            If CategoryTerm Is Nothing Then Return Category

            Return CategoryTerm.GetString(ctx)
        End Function

        Private Function GetMessage(ByVal ctx As Sydatra.Rules.Context) As String
            If MessageTerm Is Nothing Then Return Message

            Return MessageTerm.GetString(ctx)
        End Function

        '''<summary>
        '''Factory for Entity Add Event
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("ent-event-add", New String() {"ent-add-event"}, 0, 4, 0, 0)
                RegisterStringTerm("depth")
                RegisterStringTerm("category")
                RegisterStringTerm("action")
                RegisterStringTerm("message")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
                Return New EntityAddEvent(node)
            End Function

        End Class

    End Class
End Namespace
