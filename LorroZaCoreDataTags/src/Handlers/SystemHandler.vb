' Handles the "sys" tag and the empty tag key. A non-blank path value is read as a setting name
' and its value is returned. Otherwise the next segment chooses application details, the current
' date or user, virtual paths, or "var", which is passed to the base handler; any other key is
' tried as a setting name before base dispatch.
Imports LorroZa.Core.Settings

Namespace Handlers

  Friend NotInheritable Class SystemHandler
    Inherits DataTagHandler (Of SystemHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        ' The empty string lets tags with no handler key reach this handler.
        Return New String() {"sys", ""}
      End Get
    End Property

    ''' <summary>
    ''' Registers the SystemVariableHandler singleton instance with this handler when it is
    ''' constructed.
    ''' </summary>
    Public Sub New()
      Register(DataTagHandler(Of SystemVariableHandler).Instance)
    End Sub

    Public Overrides Function GetData(path As DataTagPath) As Object
      If Not String.IsNullOrWhiteSpace(path.Value) Then
        Dim setting As SystemSetting = SystemSetting.Load(path.Value, True)
        If setting Is Nothing Then
          Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Setting '{0}' not found.", path.Value)
        End If

        ' Encrypted settings return DisplayValue, not StringValue.
        Return If(setting.IsEncrypted, setting.DisplayValue, setting.StringValue)
      End If

      ' The path is replaced by its next segment, so path.Key below is that segment's key rather
      ' than the tag key.
      path = path.GetNext()

      Select Case path.Key
        Case "app.name", "name" : Return Application.Name
        Case "app.url", "url" : Return Application.URL
        Case "app.version", "version" : Return Application.GetVersion().ToString()

        Case "date" : Return DataTagHandler.FormatDate(path, DateTime.Now)
        Case "user" : Return DataTagHandler.GetUserData(path, Security.User.GetCurrentUser())

        Case "virtual-dir", "vpath" : Return Application.VirtualPath
        ' With VirtualPath "/app" this gives "/app/application/icons".
        Case "icons-dir", "icons" : Return String.Concat(Application.VirtualPath, "/application/icons")
        Case "resources-dir", "resources" : Return String.Concat(Application.VirtualPath, "/resources")

        Case "var" : Return MyBase.GetData(path)

        ' Fixed keys such as "date" or "name" are matched first, so a setting with the same name
        ' can only be read through the path value form.
        Case Else
          Dim setting As SystemSetting = SystemSetting.Load(path.Key, True)
          If setting IsNot Nothing Then Return If(setting.IsEncrypted, setting.DisplayValue, setting.StringValue)

          ' Keys that are neither fixed nor a setting name go to MyBase.GetData.
          Return MyBase.GetData(path)
      End Select
    End Function

  End Class

End Namespace
