' Runs a rule action that e-mails notifications. It resolves the recipient, subject and body terms
' against the rule context and drops recipients that are not in a configured whitelist. It then
' splits the remaining To and CC addresses into batches and sends one message per batch. The
' nested AddressList term joins its sub-terms into one comma-separated string, which
' MailClient.ToAddressList splits back into a list. GetBatch pairs the two lists up to the mail
' server's recipient limit, and AddressPair rejoins each batch for its message. Nothing is sent
' when notifications are disabled or no To address survives the whitelist, and Execute always
' returns Continue.
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Settings
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules.Internals
Imports System.Text

Namespace Actions
    ''' <summary>
    ''' Sends an e-mail notification.
    ''' </summary>
    Friend NotInheritable Class SendMail
        Inherits ActionBase

#Region " Factory "

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("send-mail", 3, 4, 0, 0)
                ' "to" and "cc" are built as AddressList terms, so each can hold several address
                ' sub-terms; "subj" and "subject" are two accepted spellings of the same value
                ' (see the constructor).
                Me.RegisterLocalTerm("to", AddressList.Factory.Instance)
                Me.RegisterLocalTerm("cc", AddressList.Factory.Instance)
                Me.RegisterStringTerm("subject")
                Me.RegisterStringTerm("body")
                Me.RegisterStringTerm("subj")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Action
                Return New SendMail(node)
            End Function

        End Class

#End Region

        Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of SendMail)()

        Private ReadOnly SendTo As Term
        Private ReadOnly SendCC As Term
        Private ReadOnly Subject As Term
        Private ReadOnly Content As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.SendTo = node.GetTerm("to", True)
            Me.SendCC = node.GetTerm("cc", False)
            ' The If operator evaluates the second call only when "subj" is absent, so "subj" wins
            ' when both are given, and only then is "subject" looked up with True, as "to" and
            ' "body" are.
            Me.Subject = If(node.GetTerm("subj", False),
                node.GetTerm("subject", True))
            Me.Content = node.GetTerm("body", True)
        End Sub

        Protected Overrides Function Execute(ctx As Sydatra.Rules.Context) As Control

            ' When disabled, a warning is logged and the rule carries on instead of failing.
            If Not SendMail.IsEnabled Then
                Log.Warn("Notifications are disabled.")
                Return Sydatra.Rules.Internals.Control.Continue
            End If

#Region " Intersect to/cc with whitelist "

            Dim listTo As List(Of String) = MailClient.ToAddressList(Me.SendTo.GetString(ctx))
            ' SendCC is Nothing when the rule has no "cc" term, so Nothing is passed in place of a
            ' string.
            Dim listCC As List(Of String) = MailClient.ToAddressList(Me.SendCC?.GetString(ctx))

            ' This is the count before whitelisting, used below to tell an empty To list apart
            ' from one that the whitelist emptied.
            Dim count As Int32 = listTo.Count

            Dim whitelist As HashSet(Of String) = SendMail.GetWhitelist()
            If whitelist.Count > 0 Then
                listTo = listTo.Where(Function(addr) whitelist.Contains(addr)).ToList
                listCC = listCC.Where(Function(addr) whitelist.Contains(addr)).ToList
            End If

            ' CC addresses alone never trigger a send; the warning is logged only when the
            ' whitelist removed every To address, not when the rule produced none.
            If listTo.Count = 0 Then
                If count > 0 Then
                    Log.Warn("Notification disabled due to whitelist.")
                End If
                Return Sydatra.Rules.Internals.Control.Continue
            End If

#End Region

            ' Subject and body are evaluated once and shared by every batch's message.
            Dim mailSubject As String = Me.Subject.GetString(ctx)
            Dim mailBody As String = Me.Content.GetString(ctx)

            ' Send email message to the batch
            For Each batch As AddressPair In Me.GetBatch(listTo, listCC)
                ' Each batch becomes its own message, so recipients beyond the server limit get
                ' separate messages with identical content.
                Dim mail = New GenericMailMessage() With
                {
                    .SendTo = batch.SendTo,
                    .SendCC = batch.SendCC,
                    .Subject = mailSubject,
                    .Body = mailBody
                }
                mail.Send()
            Next

            Return Sydatra.Rules.Internals.Control.Continue
        End Function

        ''' <summary>
        ''' Gets the email address whitelist.
        ''' </summary>
        Private Shared Function GetWhitelist() As HashSet(Of String)
            ' The setting is read and parsed on every call, and matching ignores address casing.
            Dim whitelist As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Dim value = SystemSetting.GetStringValue("mail.notifications.whitelist")

            For Each addr In MailClient.ToAddressList(value)
                whitelist.Add(addr)
            Next

            Return whitelist
        End Function

        ''' <summary>
        ''' Gets whether notifications are enabled.
        ''' </summary>
        Private Shared Function IsEnabled() As Boolean
            Return SystemSetting.GetBooleanValue("mail.notifications.enabled")
        End Function

#Region " AddressList Term "

        Private NotInheritable Class AddressList
            Inherits StringTerm

#Region " Factory "

            Friend NotInheritable Class Factory
                Inherits TermFactory

                Friend Shared ReadOnly Property Instance As New Factory

                Friend Sub New()
                    MyBase.New(1, Int32.MaxValue)
                End Sub

                Public Overrides Function Create(node As TreeNode) As Term
                    Return New AddressList(node)
                End Function

            End Class

#End Region

            Private Sub New(node As TreeNode)
                MyBase.New(node)
            End Sub

            ''' <summary>
            ''' Gets a string containing a list of addresses separated by a comma.
            ''' </summary>
            Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
                Dim addresses As New StringBuilder

                ' Entries that TrimOrNull turns into Nothing are skipped, and a comma goes only
                ' before the second and later entries, so sub-terms "a@x", "  " and " b@y " give
                ' "a@x,b@y".
                For Each term In Me.Node.SubTerms
                    Dim addr As String = term.GetString(ctx)
                    addr = addr.TrimOrNull()
                    If addr IsNot Nothing Then
                        If addresses.Length > 0 Then
                            addresses.Append(",")
                        End If
                        addresses.Append(addr)
                    End If
                Next

                Return addresses.ToString()
            End Function

        End Class

#End Region

#Region " AddressPair class "

        Private NotInheritable Class AddressPair

            Friend ReadOnly Property SendTo As String
            Friend ReadOnly Property SendCC As String

            Friend Sub New(batchTo As List(Of String), batchCC As List(Of String))
                ' The lists are joined at construction, so GetBatch can clear and reuse them after
                ' a Yield without changing a pair already handed out.
                Me.SendTo = String.Join(",", batchTo)
                Me.SendCC = String.Join(",", batchCC)
            End Sub

        End Class

#End Region

#Region " Iterator/batch function "

        ''' <summary>
        ''' Iterator function to combine sequences of paired addresses up to the max batch size.
        ''' </summary>
        Private Iterator Function GetBatch(listTo As List(Of String), listCC As List(Of String)) As IEnumerable(Of AddressPair)
            ' Because this is an iterator, the settings are loaded when the caller's For Each
            ' starts, not when GetBatch is called.
            Dim maxBatchSize As Int32 = MailServerSettings.Load().MaxRecipients

            Dim batchTo As New List(Of String)(maxBatchSize)
            Dim batchCC As New List(Of String)(maxBatchSize)

            ' Add paired addresses up to the max batch size
            For i As Int32 = 0 To listTo.Count - 1
                ' Position i of To is paired with position i of CC, and a batch is cut once it
                ' holds maxBatchSize To addresses.
                batchTo.Add(listTo(i))
                If i < listCC.Count Then
                    batchCC.Add(listCC(i))
                End If

                If batchTo.Count = maxBatchSize Then
                    Yield New AddressPair(batchTo, batchCC)
                    batchTo.Clear()
                    batchCC.Clear()
                End If
            Next

            ' Add unmatched CC addresses up to the max batch size
            For i As Int32 = listTo.Count To listCC.Count - 1
                ' CC entries beyond the To list are batched by their own count, joined to any To
                ' addresses left over from the first loop. Example: with a limit of 2, To a,b,c
                ' and CC x,y,z,w,v give (a,b | x,y), (c | z,w) and ( | v), the last with an empty
                ' To string.
                batchCC.Add(listCC(i))
                If batchCC.Count = maxBatchSize Then
                    Yield New AddressPair(batchTo, batchCC)
                    batchTo.Clear()
                    batchCC.Clear()
                End If
            Next

            ' Add the last batch
            If batchTo.Count > 0 OrElse batchCC.Count > 0 Then
                ' A MaxRecipients of zero never equals a count after an Add, so in that case every
                ' address ends up in this final batch.
                Yield New AddressPair(batchTo, batchCC)
            End If

        End Function

#End Region

    End Class

End Namespace
