' Per-user security state kept as XML through the data contract: failed-login tracking, a password
' hash, and one-time codes for password reset, email verification and approval. Each Set method
' fills a code from Crypto.GenerateCode, and the reset and verification ones also record the
' creation time. The HasExpired checks compare that time with a minutes value read from system
' settings, and the Clear methods drop the code and its time together. LoginFailed counts failures
' inside a fixed window. FromXML and ToXML convert the whole object, including the private
' members, so the hash and timestamps persist with it.
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Services

Imports System.Runtime.Serialization


Namespace Security
<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", Name:="Properties")>
Public NotInheritable Class UserProperties

  ''' <summary>
  ''' The window is measured from the first failure of the current window, and a count above
  ''' MAX_FAILED_LOGINS makes LoginFailed return True.
  ''' </summary>
  Private Const FAILED_LOGIN_PERIOD As Integer = 15
  Private Const MAX_FAILED_LOGINS As Integer = 3
  Private Const PASSWORD_RESET_CODE_EXPIRATION As String = "security.password.reset.expiration"
  Private Const VERIFICATION_CODE_EXPIRATION As String = "security.verification.expiration"

  ''' <summary>
  ''' EmitDefaultValue False leaves Nothing values out of the XML, so cleared codes and counters
  ''' disappear from the stored form and read back as Nothing.
  ''' </summary>
  <DataMember(Order:=1, EmitDefaultValue:=False)>
  Friend Property FailedLoginCount As Integer?

  <DataMember(Order:=2, EmitDefaultValue:=False)>
  Private Property FailedLoginDate As DateTime?

  <DataMember(Order:=3, EmitDefaultValue:=False)>
  Private Property PasswordHash As String

  <DataMember(Order:=4, EmitDefaultValue:=False)>
  Public Property PasswordChangedDate As DateTime?

  <DataMember(Order:=5, EmitDefaultValue:=False)>
  Public Property PasswordResetCode As String

  <DataMember(Order:=6, EmitDefaultValue:=False)>
  Private Property PasswordResetDate As DateTime?

  <DataMember(Order:=7, EmitDefaultValue:=False)>
  Public Property UnverifiedEmail As String

  <DataMember(Order:=8, EmitDefaultValue:=False)>
  Public Property VerificationCode As String

  <DataMember(Order:=9, EmitDefaultValue:=False)>
  Private Property VerificationDate As DateTime?

  <DataMember(Order:=10, EmitDefaultValue:=False)>
  Public Property ApprovalCode As String

  Public Sub ClearApprovalCode()
    ApprovalCode = Nothing
  End Sub

  Public Sub ClearPasswordResetCode()
    PasswordResetCode = Nothing
    PasswordResetDate = Nothing
  End Sub

  Public Sub ClearVerificationCode()
    VerificationCode = Nothing
    VerificationDate = Nothing
  End Sub

  Public Function HasPasswordResetCodeExpired() As Boolean
    Dim mins = [Settings].SystemSetting.GetIntegerValue(PASSWORD_RESET_CODE_EXPIRATION)
    Return HasExpired(PasswordResetDate, mins)
  End Function

  Public Function HasVerificationCodeExpired() As Boolean
    Dim mins = [Settings].SystemSetting.GetIntegerValue(VERIFICATION_CODE_EXPIRATION)
    Return HasExpired(VerificationDate, mins)
  End Function

  Public Sub ResetFailedLogins()
    FailedLoginCount = Nothing
    FailedLoginDate = Nothing
  End Sub

  Public Sub SetApprovalCode()
    ApprovalCode = Crypto.GenerateCode(32)
  End Sub

  Public Sub SetPasswordResetCode()
    PasswordResetCode = Crypto.GenerateCode(32)
    PasswordResetDate = DateTime.Now
  End Sub

  Public Sub SetVerificationCode()
    VerificationCode = Crypto.GenerateCode(32)
    VerificationDate = DateTime.Now
  End Sub

  Public Sub SetPassword(password As String)
    PasswordHash = Crypto.HashPassword(password)
    PasswordChangedDate = DateTime.Now
  End Sub

  Public Function VerifyPassword(password As String) As Boolean
    ' A blank password and a user with no stored hash both fail before Crypto is called.
    If String.IsNullOrWhiteSpace(password) Then Return False
    If String.IsNullOrWhiteSpace(PasswordHash) Then Return False
    Return Crypto.VerifyPassword(password, PasswordHash)
  End Function

  ''' <summary>
  ''' Example with the constants above: failures at minutes 0, 5 and 10 give counts 1, 2 and 3 and
  ''' return False. A fourth at minute 12 gives 4 and returns True. A fourth at minute 20 is more
  ''' than 15 minutes after the window start, so the count restarts at 1.
  ''' </summary>
  Friend Function LoginFailed() As Boolean

    Dim count = 0
    If FailedLoginCount.HasValue Then
      count = FailedLoginCount.Value
    End If

    If count = 0 Then
      FailedLoginDate = DateTime.Now
    ElseIf FailedLoginDate.HasValue Then
      Dim elapsed = DateTime.Now.Subtract(FailedLoginDate.Value)
      If elapsed.TotalMinutes > FAILED_LOGIN_PERIOD Then
        FailedLoginDate = DateTime.Now
        count = 0
      End If
    End If
    FailedLoginCount = count + 1

    Return FailedLoginCount.Value > MAX_FAILED_LOGINS

  End Function

  Friend Shared Function FromXML(xml As String) As UserProperties
    If String.IsNullOrWhiteSpace(xml) Then Return Nothing
    Return ContractSerializer.FromXML(Of UserProperties)(xml)
  End Function

  Friend Shared Function ToXML(obj As UserProperties) As String
    If obj Is Nothing Then Return Nothing
    Return ContractSerializer.ToXML(Of UserProperties)(obj, False)
  End Function

  ''' <summary>
  ''' A missing date counts as expired, so a code that was never set, or was cleared, never passes.
  ''' With 60 minutes, a code 60.5 minutes old is expired and one exactly 60 minutes old is not.
  ''' </summary>
  Private Function HasExpired(codeDate As DateTime?, expirationMins As Integer) As Boolean
    If Not codeDate.HasValue Then Return True
    Dim elapsed = DateTime.Now.Subtract(codeDate.Value)
    If elapsed.TotalMinutes > expirationMins Then Return True
    Return False
  End Function

End Class
End Namespace
