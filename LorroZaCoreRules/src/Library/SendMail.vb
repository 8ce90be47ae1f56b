' Implements the send-mail rule action, which evaluates recipient, subject and body terms and
' sends one or more generic mail messages. Execute first checks the notifications-enabled system
' setting. It then filters To and CC addresses through an optional whitelist setting and gathers
' attachments from nested attach and attachments actions. Finally it splits the recipients into
' batches sized by the mail server's maximum recipient count. The nested Attach action builds one
' attachment from inline content or a file path, while Attachments fetches a set held by the
' EntityContext under an id.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Rules.Internals

Namespace Library

    '   [action(send-mail)]
    '       : Triggers an email message with the specified content.
    '   [/action]
    Friend NotInheritable Class SendMail
        Inherits Sydatra.Rules.Internals.ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory


            Friend Sub New()
                MyBase.New("send-mail", 3, 4, 0, Integer.MaxValue)
                ' To and cc use AddressList term factories; Execute reads them with GetString and
                ' splits them with MailClient.ToAddressList.
                RegisterLocalTerm("to", AddressList.Factory.Instance)
                RegisterLocalTerm("cc", AddressList.Factory.Instance)
                RegisterStringTerm("subject")
                RegisterStringTerm("body")
                RegisterLocalAction("attach", SendMail.Attach.Factory.Instance)
                RegisterLocalAction("attachments", SendMail.Attachments.Factory.Instance)
                OnlyLocalTerms = True
                OnlyLocalActions = True
            End Sub


            Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
                Return New SendMail(node)
            End Function

        End Class


        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            SendTo = node.GetTerm("to")
            ' Cc is looked up with False and may be Nothing, so Execute reads it through ?. and
            ' passes Nothing to ToAddressList in that case.
            SendCC = node.GetTerm("cc", False)
            Subject = node.GetTerm("subject")
            Content = node.GetTerm("body")
        End Sub


        Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of SendMail)()


        Private ReadOnly SendTo As Term
        Private ReadOnly SendCC As Term
        Private ReadOnly Subject As Term
        Private ReadOnly Content As Term


        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control

            ' When notifications are disabled, the action logs a warning and returns Continue, so
            ' the rule keeps running without sending.
            If Not SendMail.IsEnabled Then
                Log.Warn("Notifications are disabled.")
                Return Control.Continue
            End If

            Dim listTo As List(Of String) = MailClient.ToAddressList(SendTo.GetString(ctx))
            Dim listCC As List(Of String) = MailClient.ToAddressList(SendCC?.GetString(ctx))
            ' The unfiltered To count is kept so that a list emptied by filtering can be told
            ' apart from one that was empty from the start.
            Dim lenTo As Integer = listTo.Count

            ' Remove any email addresses that are not in the whitelist.
            Dim whitelist As HashSet(Of String) = GetWhitelist()
            ' An empty whitelist setting means no filtering; otherwise To and CC each keep only
            ' listed addresses, compared case-insensitively through the HashSet's comparer.
            If whitelist.Count > 0 Then
                listTo = listTo.Where(Function(addr) whitelist.Contains(addr)).ToList()
                listCC = listCC.Where(Function(addr) whitelist.Contains(addr)).ToList()
            End If

            ' No message is sent without a To recipient, even if CC addresses remain; the warning
            ' is logged only when the whitelist removed every To address.
            If listTo.Count = 0 Then
                If lenTo > 0 Then Log.Warn("Notification disabled due to whitelist.")
                Return Control.Continue
            End If

            ' Subject, body and attachments are evaluated once, before batching, so every batch
            ' message receives identical content.
            Dim subj As String = Subject.GetString(ctx)
            Dim body As String = Content.GetString(ctx)
            Dim attch As MailAttachments = GetAttachments(ctx)

            For Each batch In GetBatch(listTo, listCC)
                Dim mail As New GenericMailMessage
                mail.SendTo = batch.SendTo
                mail.SendCC = batch.SendCC
                mail.Subject = subj
                mail.Body = body
                If attch IsNot Nothing Then mail.Attachments.AddRange(attch)

                mail.Send()
            Next

            Return Control.Continue

        End Function


        Private Function GetAttachments(ByVal ctx As Sydatra.Rules.Context) As MailAttachments
            Dim attch As New MailAttachments

            ' Nested actions are collected in two passes, all attach entries before all
            ' attachments entries, each filtered by OfType to its expected class.
            For Each act In Node.GetActions("attach", 0, Integer.MaxValue).OfType(Of Attach)()
                attch.Add(act.GetAttachment(ctx))
            Next

            For Each act In Node.GetActions("attachments", 0, Integer.MaxValue).OfType(Of Attachments)()
                attch.AddRange(act.GetAttachments(ctx))
            Next

            Return attch
        End Function

        Private Shared Function GetWhitelist() As HashSet(Of String)
            ' The whitelist setting is parsed with the same ToAddressList used for recipients, and
            ' the ordinal ignore-case comparer makes membership checks case-insensitive.
            Dim whitelist As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim val As String = LorroZa.Core.Settings.SystemSetting.GetStringValue("mail.notifications.whitelist")
            For Each addr In MailClient.ToAddressList(val)
                whitelist.Add(addr)
            Next
            Return whitelist
        End Function

        Private Shared Function IsEnabled() As Boolean
            Return LorroZa.Core.Settings.SystemSetting.GetBooleanValue("mail.notifications.enabled")
        End Function


        ''' <summary>
        ''' Pairs CC addresses with To addresses by index and cuts a batch whenever To, or CC once
        ''' To is exhausted, reaches MaxRecipients. For example, with MaxRecipients 2, To a,b,c and
        ''' CC x, the batches are (a,b; x) then (c; none). With To a and CC x,y,z, they are (a; x,y)
        ''' then (none; z), a batch carrying only CC.
        ''' </summary>
        Private Iterator Function GetBatch(ByVal listTo As List(Of String), ByVal listCC As List(Of String)) As IEnumerable(Of AddressPair)
            Dim maxRecipients As Integer = MailServerSettings.Load().MaxRecipients
            Dim batchTo = New List(Of String)(maxRecipients)
            Dim batchCC = New List(Of String)(maxRecipients)
            For i As Integer = 0 To listTo.Count - 1
                batchTo.Add(listTo(i))
                ' A CC address is added only alongside the To address at the same index, so within
                ' this loop a batch never holds more CC than To entries.
                If i < listCC.Count Then batchCC.Add(listCC(i))
                If batchTo.Count = maxRecipients Then

                    Yield New AddressPair(batchTo, batchCC)
                    batchTo.Clear()
                    batchCC.Clear()

                End If
            Next
            ' CC addresses beyond the length of To keep filling the current batch, which may
            ' already hold To entries from the first loop.
            For i As Integer = listTo.Count To listCC.Count - 1
                batchCC.Add(listCC(i))
                If batchCC.Count = maxRecipients Then

                    Yield New AddressPair(batchTo, batchCC)
                    batchTo.Clear()
                    batchCC.Clear()

                End If
            Next

            ' The final partial batch is emitted only if it holds any address.
            If batchTo.Count > 0 OrElse batchCC.Count > 0 Then
                Yield New AddressPair(batchTo, batchCC)
            End If

        End Function


        Private NotInheritable Class AddressPair
            ''' <summary>
            ''' Lists are joined into comma-separated strings here because GetBatch clears and
            ''' reuses the same lists right after each yield.
            ''' </summary>
            Friend Sub New(ByVal batchTo As List(Of String), ByVal batchCC As List(Of String))
                Me._SendTo = String.Join(",", batchTo)
                Me._SendCC = String.Join(",", batchCC)
            End Sub


            Private _SendTo As String
            Friend ReadOnly Property SendTo() As String
                Get
                    Return _SendTo
                End Get
            End Property


            Private _SendCC As String
            Friend ReadOnly Property SendCC() As String
                Get
                    Return _SendCC
                End Get
            End Property

        End Class


        Private NotInheritable Class Attach
            Inherits ActionBase

            Friend NotInheritable Class Factory
                Inherits LocalActionFactory

                Friend Shared ReadOnly Property Instance As New Factory


                Friend Sub New()
                    MyBase.New(1, 3, 0, 0)
                    RegisterStringTerm("name")
                    RegisterStringTerm("content")
                    RegisterStringTerm("path")
                    RegisterStringTerm("type")
                    OnlyLocalTerms = True
                End Sub

                Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
                    Return New Attach(node)
                End Function

            End Class

            Private Sub New(ByVal node As TreeNode)
                MyBase.New(node)
                ContentTerm = node.GetTerm("content", False)
                ' With inline content, name is required and path is not read; without content,
                ' name is optional and path is required. Both statements after Else belong to the
                ' Else branch of this single-line If.
                If ContentTerm IsNot Nothing Then NameTerm = node.GetTerm("name") _
                   Else NameTerm = node.GetTerm("name", False) : PathTerm = node.GetTerm("path")

                TypeTerm = node.GetTerm("type", False)
            End Sub

            Private ReadOnly ContentTerm As Term ' <-- inline
            Private ReadOnly NameTerm As Term
            Private ReadOnly PathTerm As Term ' <-- file
            Private ReadOnly TypeTerm As Term


            Friend Function GetAttachment(ctx As Sydatra.Rules.Context) As MailAttachment
                Dim name As String = GetName(ctx)
                Dim mediaType As String = GetMediaType(ctx)
                ' Content mode depends on whether a content term was given, not on its value; name
                ' and media type are evaluated first, so their validation errors come first.
                If ContentTerm IsNot Nothing Then
                    Dim content As String = GetContent(ctx)
                    Return MailAttachment.CreateContent(name, content, mediaType)
                Else
                    Dim filePath As String = GetFilePath(ctx)
                    Return MailAttachment.CreateFile(name, filePath, mediaType)
                End If
            End Function

            Private Function GetName(ctx As Sydatra.Rules.Context) As String
                ' An absent name term yields Nothing, but a present one that evaluates blank
                ' throws a RuleException; the value is trimmed.
                If NameTerm Is Nothing Then Return Nothing

                Dim val As String = NameTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(val) Then Throw New Sydatra.Rules.RuleException(NameTerm.Node, "Name term must have value.")
                Return val.Trim()
            End Function

            Private Function GetMediaType(ctx As Sydatra.Rules.Context) As String
                If TypeTerm Is Nothing Then Return Nothing

                Dim val As String = TypeTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(val) Then Throw New Sydatra.Rules.RuleException(TypeTerm.Node, "Type term must have value.")
                Return val.Trim()
            End Function

            ''' <summary>
            ''' Unlike name, type and path, inline content is returned untrimmed, so its whitespace
            ''' is preserved.
            ''' </summary>
            Private Function GetContent(ctx As Sydatra.Rules.Context) As String
                Dim val As String = ContentTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(val) Then Throw New Sydatra.Rules.RuleException(ContentTerm.Node, "Content term must have value.")
                Return val
            End Function

            Private Function GetFilePath(ctx As Sydatra.Rules.Context) As String
                If PathTerm Is Nothing Then Throw New Sydatra.Rules.RuleException(Node, "Path term is required.")
                Dim val As String = PathTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(val) Then Throw New Sydatra.Rules.RuleException(PathTerm.Node, "Path term must have value.")
                Return val.Trim()
            End Function

        End Class


        Private NotInheritable Class Attachments
            Inherits ActionBase

            Friend NotInheritable Class Factory
                Inherits LocalActionFactory

                Friend Shared ReadOnly Property Instance As New Factory


                Friend Sub New()
                    MyBase.New(0, 1, 0, 0)
                    RegisterStringTerm("id")
                    OnlyLocalTerms = True
                End Sub


                Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
                    Return New Attachments(node)
                End Function

            End Class

            Private Sub New(ByVal node As TreeNode)
                MyBase.New(node)
                IDTerm = node.GetTerm("id", False)
                ' An explicit id term is evaluated on each execution; otherwise the node's own id
                ' is read once here and reused.
                If IDTerm Is Nothing Then ID = node.GetID
            End Sub

            Private ReadOnly ID As String
            Private ReadOnly IDTerm As Term


            Friend Function GetAttachments(ByVal ctx As Sydatra.Rules.Context) As MailAttachments
                ' Attachments are looked up on the EntityContext by this node and id; DirectCast
                ' fails if the context is any other kind.
                Return DirectCast(ctx, EntityContext).Attachments.GetAttachments(Node, GetID(ctx))
            End Function

            Private Function GetID(ByVal ctx As Sydatra.Rules.Context) As String
                If IDTerm Is Nothing Then Return ID

                Dim val As String = IDTerm.GetString(ctx)
                If String.IsNullOrWhiteSpace(val) Then Throw New Sydatra.Rules.RuleException(IDTerm.Node, "Attachments ID term must have a value.")
                Return val
            End Function

        End Class


    End Class

End Namespace
