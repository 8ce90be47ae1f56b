' PasswordPolicy holds a minimum length and minimum counts for uppercase, lowercase, digit and
' special characters. It is serialized as a data contract and stored as one system setting under a
' fixed key. IsValid checks length and category counts with regexes, while IsAllowed separately
' checks a blacklist file. A caller wanting both rules must call both. ToString builds a readable
' rule sentence from resource strings, using the Append helper to place commas and "and".
Imports System.IO
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.RegularExpressions

Imports LorroZa.Core.Settings

Namespace Security

  <DataContract(Name:="PasswordPolicy", [Namespace]:="http://schemas.garvira.com/v5.2/Core")>
  Public NotInheritable Class PasswordPolicy

#Region " Private Class Members "

    Private Const SETTING_ID As String = "security.password.policy"

    ''' <summary>
    ''' The classes cover ASCII only, so OtherREX counts any other character as special, including
    ''' spaces and accented letters.
    ''' </summary>
    Private Shared ReadOnly DigitREX As New Regex("[0-9]")
    Private Shared ReadOnly LowerREX As New Regex("[a-z]")
    Private Shared ReadOnly UpperREX As New Regex("[A-Z]")
    Private Shared ReadOnly OtherREX As New Regex("[^0-9A-Za-z]")

#End Region

#Region " Public Properties "

    Private _MinLength As Int32

    <DataMember(Order:=1)>
    Public Property MinLength() As Integer
      Get
        Return _MinLength
      End Get
      Set(ByVal value As Integer)
        _MinLength = value
      End Set
    End Property

    Private _MinUpper As Int32

    <DataMember(Order:=2)>
    Public Property MinUpper() As Integer
      Get
        Return _MinUpper
      End Get
      Set(ByVal value As Integer)
        _MinUpper = value
      End Set
    End Property

    Private _MinLower As Int32

    <DataMember(Order:=3)>
    Public Property MinLower() As Integer
      Get
        Return _MinLower
      End Get
      Set(ByVal value As Integer)
        _MinLower = value
      End Set
    End Property

    Private _MinDigits As Int32

    <DataMember(Order:=4)>
    Public Property MinDigits() As Integer
      Get
        Return _MinDigits
      End Get
      Set(ByVal value As Integer)
        _MinDigits = value
      End Set
    End Property

    Private _MinSpecial As Int32

    <DataMember(Order:=5)>
    Public Property MinSpecial() As Integer
      Get
        Return _MinSpecial
      End Get
      Set(ByVal value As Integer)
        _MinSpecial = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Sub New()
      ' By default the policy asks for 12 characters and no category minimums.
      MinLength = 12
      MinUpper = 0
      MinLower = 0
      MinDigits = 0
      MinSpecial = 0
    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' This is Shared and reads no policy settings, so the result is not checked against any
    ''' instance's rules.
    ''' </summary>
    Public Shared Function GeneratePassword() As String
      Return Sydatra.Core.Security.Crypto.GenerateCode(10)
    End Function

#End Region

#Region " Public Methods "

    Public Function IsAllowed(ByVal password As String) As Boolean
      ' The file is read again on every call, line by line. A missing file allows every password.
      Dim filepath As String = Path.Combine(Application.ConfigPath, "password-blacklist.txt")
      If Not File.Exists(filepath) Then
        Return True
      End If

      For Each line As String In File.ReadLines(filepath)
        ' A line matches only when it equals the whole password, ignoring case. Lines are not
        ' trimmed, so a line with a trailing space never matches.
        If String.Equals(line, password, StringComparison.OrdinalIgnoreCase) Then
          Return False
        End If
      Next

      Return True
    End Function

    Public Function IsValid(ByVal password As String) As Boolean
      ' Empty or whitespace-only passwords fail even when MinLength is 0.
      If String.IsNullOrWhiteSpace(password) Then
        Return False
      End If

      If password.Length < _MinLength Then
        Return False
      End If

      ' Each category check is skipped when its minimum is zero or less. Matches counts single
      ' characters, so "AbC1" has 2 uppercase.
      If _MinUpper > 0 AndAlso UpperREX.Matches(password).Count < _MinUpper Then
        Return False
      End If

      If _MinLower > 0 AndAlso LowerREX.Matches(password).Count < _MinLower Then
        Return False
      End If

      If _MinDigits > 0 AndAlso DigitREX.Matches(password).Count < _MinDigits Then
        Return False
      End If

      If _MinSpecial > 0 AndAlso OtherREX.Matches(password).Count < _MinSpecial Then
        Return False
      End If

      Return True
    End Function

    Public Shared Function Load() As PasswordPolicy
      Return SystemSetting.GetObject(Of PasswordPolicy)(SETTING_ID)
    End Function

    Public Sub Save()
      SystemSetting.SetObject(SETTING_ID, Me)
    End Sub

    Public Overrides Function ToString() As String
      Dim sb As New StringBuilder()
      ' Example: with MinLength 12, MinUpper 1 and MinDigits 2, num is 3. Upper prints "1
      ' <upper>". Lower is skipped. Digit is last with count 1, so it prints " and 2 <digit>". The
      ' plural chars word ends the clause.
      sb.AppendFormat(My.Resources.PASSWORD_POLICY_1, _MinLength)

      ' num adds character counts, not categories, so the singular word appears only when exactly
      ' one category asks for exactly one character.
      Dim num As Integer = _MinUpper + _MinLower + _MinDigits + _MinSpecial
      If num > 0 Then
        sb.Append(", ").Append(My.Resources.PASSWORD_POLICY_2).Append(" ")

        Dim comma As Boolean = False, count As Integer = 0

        PasswordPolicy.Append(sb, My.Resources.PASSWORD_POLICY_UPPER, MinUpper, comma, count, False)
        ' A category is marked last when no later category has a positive minimum, which puts
        ' "and" before the final listed item.
        PasswordPolicy.Append(sb, My.Resources.PASSWORD_POLICY_LOWER, MinLower, comma, count, MinDigits <= 0 AndAlso MinSpecial <= 0)
        PasswordPolicy.Append(sb, My.Resources.PASSWORD_POLICY_DIGIT, MinDigits, comma, count, MinSpecial <= 0)
        PasswordPolicy.Append(sb, My.Resources.PASSWORD_POLICY_SPECIAL, MinSpecial, comma, count, True)

        sb.Append(" ")
        If num = 1 Then
          sb.Append(My.Resources.PASSWORD_POLICY_CHAR)
        Else
          sb.Append(My.Resources.PASSWORD_POLICY_CHARS)
        End If
      End If

      sb.Append(".")
      Return sb.ToString()
    End Function

#End Region

#Region " Private Shared Methods "

    ''' <summary>
    ''' Items with a non-positive value are skipped. The first printed item only sets comma. Later
    ''' ones get ", ", except the last, which gets " and " after one item or ", and " after two or
    ''' more. count records how many items were printed.
    ''' </summary>
    Private Shared Sub Append(ByVal msg As StringBuilder, ByVal cat As String,
                              ByVal val As Integer, ByRef comma As Boolean,
                              ByRef count As Integer, ByVal last As Boolean)

      If val <= 0 Then
        Return
      End If

      If comma Then
        If last Then
          If count = 1 Then
            msg.Append(" and ")
          ElseIf count > 1 Then
            msg.Append(", and ")
          End If
        Else
          msg.Append(", ")
        End If
      Else
        comma = True
      End If

      msg.AppendFormat("{0} {1}", val, cat)
      count += 1
    End Sub

#End Region

  End Class

End Namespace
