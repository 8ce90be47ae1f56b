Imports LorroZa.Core.Licensing
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security

Namespace Services.Licensing

  ''' <summary>
  ''' Mails the identity that the licensing settings name to be told of errors (NotifyOnError) the
  ''' notification message, at most once every NotifyInterval minutes. Runs in the caller's data
  ''' session.
  ''' </summary>
  Friend NotInheritable Class LicensingNotification

    Private Sub New()
    End Sub

    Friend Shared Sub Send()
      Dim settings As LicensingSettings = LicensingSettings.Load()
      If String.IsNullOrWhiteSpace(settings.NotifyOnError) Then Return
      If settings.LastNotification.HasValue AndAlso Date.Now < settings.LastNotification.Value.AddMinutes(settings.NotifyInterval) Then Return

      Dim addrs As New List(Of String)
      Dim ident As Identity = Identity.Load(settings.NotifyOnError)
      If TypeOf ident Is User Then
        addrs.Add(DirectCast(ident, User).Email)
      ElseIf TypeOf ident Is Group Then
        addrs.AddRange(From member As User In DirectCast(ident, Group) Where member.IsActive Select member.Email)
      End If
      addrs.RemoveAll(Function(addr) String.IsNullOrWhiteSpace(addr))
      If addrs.Count = 0 Then Return

      Dim message As New GenericMailMessage With {
        .SendTo = String.Join(",", addrs),
        .Subject = "Licensing Failed",
        .Body = If(settings.NotifyMessage, LicensingEvent.GetRecentEvent()?.Message)}
      message.Send()
      settings.LastNotification = Date.Now
      settings.Save()
    End Sub

  End Class

End Namespace
