' Checks and normalises user data before it is stored, and raises a ServiceException with a
' specific fault code and resource message at the first rule that fails. Validate runs the
' per-field checks in a fixed order and writes each result back onto the DTO, so trimmed values
' replace the input and blank optional fields become Nothing. Name and email are also checked for
' uniqueness when the caller asks, and ValidateAccess separately guards operations on the system
' administrators group.
Imports Sydatra.Server.Services
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security
Imports LorroZa.Server.Security
Imports LorroZa.Services.Security

Namespace Services.Security

	Friend NotInheritable Class UserValidator

		''' <summary>
		''' Only a caller whose group set includes the system administrators group ID may act on
		''' that group; any other group passes without a check.
		''' </summary>
		Friend Shared Sub ValidateAccess(ByVal grp As Group, ByVal groupIDs As HashSet(Of Integer))
			If grp.IsSystemAdministrators AndAlso Not (groupIDs.Contains(Group.GetSystemAdministratorsID)) Then
				Throw New ServiceException(GroupValidationFaults.GroupOperationNotAllowed, My.Resources.USER_OPERATION_NOT_ALLOWED, grp.Name)
			End If

		End Sub

		''' <summary>
		''' Fields are checked and written back one at a time. If the email fails, for example, Name
		''' and Description on usr have already been replaced with their cleaned values when the
		''' exception propagates.
		''' </summary>
		Friend Shared Sub Validate(ByVal usr As UserDTO, ByVal uniqueName As Boolean, ByVal uniqueMail As Boolean)
			usr.Name = ValidateName(usr.Name, uniqueName)
			usr.Description = ValidateDescription(usr.Description)
			usr.Email = ValidateEmail(usr.Email, uniqueMail)
			usr.FirstName = ValidateFirstName(usr.FirstName)
			usr.LastName = ValidateLastName(usr.LastName)
			usr.Title = ValidateTitle(usr.Title)
			usr.Department = ValidateDepartment(usr.Department)
		End Sub

		Friend Shared Function ValidateEmail(ByVal email As String, ByVal uniqueMail As Boolean) As String
			' A blank address is an error only under local authentication; otherwise the user may
			' have no email and Nothing is stored.
			If String.IsNullOrWhiteSpace(email) Then
				If SecuritySettings.IsLocalAuth Then
					Throw New ServiceException(UserValidationFaults.EmailRequired, My.Resources.USER_EMAIL_REQUIRED)
				Else
					Return Nothing
				End If
			End If
			' Trimming comes before the format, domain and uniqueness checks, so an address with
			' surrounding spaces is tested and stored without them.
			email = email.Trim
			If Not (MailServerSettings.IsValidAddress(email)) Then
				Throw New ServiceException(UserValidationFaults.EmailInvalid, My.Resources.USER_EMAIL_INVALID)
			ElseIf Not (MailServerSettings.IsValidDomain(email)) Then
				Throw New ServiceException(UserValidationFaults.EmailInvalidDomain, My.Resources.USER_EMAIL_INVALID_DOMAIN)
			End If
			If uniqueMail AndAlso User.ExistsByEmail(email) Then
				Throw New ServiceException(UserValidationFaults.EmailNotUnique, My.Resources.USER_EMAIL_NOT_UNIQUE, email)
			End If
			Return email
		End Function

		Private Shared Function ValidateName(ByVal name As String, ByVal uniqueName As Boolean) As String
			If (String.IsNullOrWhiteSpace(name)) Then
				Throw New ServiceException(UserValidationFaults.NameRequired, My.Resources.USER_NAME_REQUIRED)
			End If
			name = name.Trim()
			' The 255 limit applies after trimming, so a 257-character input with one space at
			' each end passes.
			If (name.Length > 255) Then
				Throw New ServiceException(UserValidationFaults.NameTooLong, My.Resources.USER_NAME_TOO_LONG, 255)
			End If
			' Uniqueness is checked through Identity.Exists rather than a user lookup, and is
			' skipped when uniqueName is False.
			If uniqueName AndAlso Identity.Exists(name) Then
				Throw New ServiceException(UserValidationFaults.NameNotUnique, My.Resources.IDENTITY_NAME_NOT_UNIQUE, name)
			End If
			Return name
		End Function

		Private Shared Function ValidateDescription(ByVal desc As String) As String
			' Blank descriptions become Nothing rather than an empty string. The 1000 limit, like
			' the 50 limit in the methods below, is counted on the trimmed text.
			If String.IsNullOrWhiteSpace(desc) Then
				Return Nothing
			End If
			desc = desc.Trim()
			If desc.Length > 1000 Then
				Throw New ServiceException(UserValidationFaults.DescriptionTooLong, My.Resources.USER_DESC_TOO_LONG, 1000)
			End If
			Return desc
		End Function

		Private Shared Function ValidateFirstName(ByVal name As String) As String
			If String.IsNullOrWhiteSpace(name) Then
				Return Nothing
			End If
			name = name.Trim()
			If name.Length > 50 Then
				Throw New ServiceException(UserValidationFaults.FirstNameTooLong, My.Resources.REGISTRATION_FIRST_NAME_TOO_LONG, 50)
			End If
			Return name
		End Function

		Private Shared Function ValidateLastName(ByVal name As String) As String
			If String.IsNullOrWhiteSpace(name) Then
				Return Nothing
			End If
			name = name.Trim()
			If name.Length > 50 Then
				Throw New ServiceException(UserValidationFaults.LastNameTooLong, My.Resources.REGISTRATION_LAST_NAME_TOO_LONG, 50)
			End If
			Return name
		End Function

		Private Shared Function ValidateTitle(ByVal title As String) As String
			If String.IsNullOrWhiteSpace(title) Then
				Return Nothing
			End If
			title = title.Trim()
			If title.Length > 50 Then
				Throw New ServiceException(UserValidationFaults.TitleTooLong, My.Resources.REGISTRATION_TITLE_TOO_LONG, 50)
			End If
			Return title
		End Function

		Private Shared Function ValidateDepartment(ByVal dept As String) As String
			If String.IsNullOrWhiteSpace(dept) Then
				Return Nothing
			End If
			dept = dept.Trim()
			If dept.Length > 50 Then
				Throw New ServiceException(UserValidationFaults.DepartmentTooLong, My.Resources.REGISTRATION_DEPT_TOO_LONG, 50)
			End If
			Return dept
		End Function

	End Class

End Namespace
