Imports AutoMapper
Imports LorroZa.Services.Security
Imports LorroZa.Services.Themes
Imports LorroZa.Web
Imports LorroZa.Web.Manage.Modules.Security
Imports LorroZa.Web.Manage.Modules.Themes
Imports LorroZa.Web.Shared.Modules.Themes
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts

''' <summary>
''' The other kinds of arbiter: a settings arbiter (no id, plain Arbiter) and one keyed by a text
''' id (ArbiterIdOfString), each through its service client.
''' </summary>
<Collection("AutoMapper")>
Public Class SettingsArbiterTests

    ''' <summary>Keeps one policy; a minimum over 50 is refused with PasswordIsWeak.</summary>
    Public Class FakePasswordService
        Implements IPasswordService

        ''' <summary>
        ''' Not ReadOnly, because SavePasswordPolicy replaces the whole instance; tests must set it
        ''' before loading, or reading its fields throws NullReferenceException.
        ''' </summary>
        Public Shared Stored As PasswordPolicyDTO

        Public Function LoadPasswordPolicy() As ServiceResponse(Of PasswordPolicyDTO) Implements IPasswordService.LoadPasswordPolicy
            ' The five minimums are copied into a new DTO, so edits on the screen model never
            ' reach Stored until a save replaces it.
            Return New ServiceResponse(Of PasswordPolicyDTO)(New PasswordPolicyDTO With {.MinLength = Stored.MinLength, .MinDigits = Stored.MinDigits, .MinLower = Stored.MinLower, .MinUpper = Stored.MinUpper, .MinSpecial = Stored.MinSpecial})
        End Function

        Public Function SavePasswordPolicy(policy As PasswordPolicyDTO) As ServiceResponse Implements IPasswordService.SavePasswordPolicy
            ' The limit is inclusive: 50 passes and 51 is refused; the early return keeps the
            ' previous policy in Stored.
            If policy.MinLength > 50 Then Return New ServiceResponse With {.Error = New ServiceError(IPasswordService.Error.PasswordIsWeak, "Minimum length must be 50 or less.")}
            ' The DTO passed in is stored as it is, so the test reads the saved values straight
            ' from Stored.
            Stored = policy
            Return New ServiceResponse
        End Function

        Public Function ChangePassword(username As String, oldPassword As String, newPassword As String) As ServiceResponse Implements IPasswordService.ChangePassword
            Throw New NotSupportedException()
        End Function

        Public Function SetPassword(username As String, newPassword As String) As ServiceResponse Implements IPasswordService.SetPassword
            Throw New NotSupportedException()
        End Function

        Public Function RequestPasswordReset(email As String) As ServiceResponse Implements IPasswordService.RequestPasswordReset
            Throw New NotSupportedException()
        End Function

        Public Function ResetPassword(code As String, newPassword As String) As ServiceResponse Implements IPasswordService.ResetPassword
            Throw New NotSupportedException()
        End Function

        Public Function ValidatePasswordResetCode(code As String) As ServiceResponse Implements IPasswordService.ValidatePasswordResetCode
            Throw New NotSupportedException()
        End Function

        Public Function GetPasswordPolicyMessage() As ServiceResponse(Of String) Implements IPasswordService.GetPasswordPolicyMessage
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>Keeps custom colours by id; an id with a space is refused with InvalidID.</summary>
    Public Class FakeColorService
        Implements IColorService

        ''' <summary>
        ''' Keyed by the colour's text id, which is also the key the arbiter loads by once the
        ''' colour is created.
        ''' </summary>
        Public Shared ReadOnly Colors As New Dictionary(Of String, CustomColorDTO)

        Public Function AddCustomColor(color As CustomColorDTO) As ServiceResponse Implements IColorService.AddCustomColor
            ' Only a space is refused: "brand blue" fails and "brand-blue" passes; an id of
            ' Nothing would throw on Contains.
            If color.ID.Contains(" ") Then Return New ServiceResponse With {.Error = New ServiceError(IColorService.Error.InvalidID, "The id may not hold spaces.")}
            Colors(color.ID) = color
            Return New ServiceResponse
        End Function

        Public Function LoadCustomColor(colorID As String) As ServiceResponse(Of CustomColorDTO) Implements IColorService.LoadCustomColor
            ' An unknown id throws KeyNotFoundException instead of answering an error response.
            Return New ServiceResponse(Of CustomColorDTO)(Colors(colorID))
        End Function

        Public Function SaveCustomColor(color As CustomColorDTO) As ServiceResponse Implements IColorService.SaveCustomColor
            ' The colour is replaced by id without the space check, which applies only when
            ' adding.
            Colors(color.ID) = color
            Return New ServiceResponse
        End Function

        Public Function DeleteCustomColors(colorIDs As StringCollection) As ServiceResponse Implements IColorService.DeleteCustomColors
            Throw New NotSupportedException()
        End Function

        Public Function GetCustomColors() As ServiceResponse(Of CustomColorCollection) Implements IColorService.GetCustomColors
            Throw New NotSupportedException()
        End Function

        Public Function ExportCustomColors() As ServiceResponse(Of ExportResponse) Implements IColorService.ExportCustomColors
            Throw New NotSupportedException()
        End Function

        Public Function ImportCustomColors(filePath As String) As ServiceResponse Implements IColorService.ImportCustomColors
            Throw New NotSupportedException()
        End Function

        Public Function LoadBrandingColors() As ServiceResponse(Of BrandingColorCollection) Implements IColorService.LoadBrandingColors
            Throw New NotSupportedException()
        End Function

        Public Function SaveBrandingColors(colors As BrandingColorCollection) As ServiceResponse Implements IColorService.SaveBrandingColors
            Throw New NotSupportedException()
        End Function

        Public Function ExportBrandingColors() As ServiceResponse(Of ExportResponse) Implements IColorService.ExportBrandingColors
            Throw New NotSupportedException()
        End Function

        Public Function ImportBrandingColors(filePath As String) As ServiceResponse Implements IColorService.ImportBrandingColors
            Throw New NotSupportedException()
        End Function
    End Class

    Shared Sub New()
        ' Registered once in the shared constructor, before either test builds an arbiter.
        ServiceLocator.RegisterService(GetType(IPasswordService), GetType(FakePasswordService))
        ServiceLocator.RegisterService(GetType(IColorService), GetType(FakeColorService))
    End Sub

    <Fact>
    Public Sub PasswordPolicyIsLoadedAndSavedAndARefusedPolicyIsThrownAsARuleViolation()
        ' MinDigits is set so that, after a save that changes only MinUpper, its value still being
        ' 1 shows the untouched fields were carried through.
        FakePasswordService.Stored = New PasswordPolicyDTO With {.MinLength = 8, .MinDigits = 1}

        Dim arbiter As New PasswordPolicyArbiter
        arbiter.Load()
        ' The cast lets the policy fields be set; it throws InvalidCastException if the target is
        ' of another type.
        Dim policy = DirectCast(arbiter.InnerTarget, PasswordPolicyUIO)
        Assert.Equal(8, policy.MinLength)

        policy.MinUpper = 2
        ' Commit alone, without Save, stores the policy here: the next assert finds MinUpper 2 in
        ' Stored.
        arbiter.Commit()
        Assert.Equal(2, FakePasswordService.Stored.MinUpper)
        Assert.Equal(1, FakePasswordService.Stored.MinDigits)

        ' The value 51 is one past the fake's limit of 50.
        policy.MinLength = 51
        ' Unlike the group and colour arbiters, whose refusals stay in Errors, this arbiter's
        ' refused save surfaces as a thrown RuleViolation.
        Dim violation = Assert.Throws(Of RuleViolation)(Sub() arbiter.Commit())
        ' The violation's code is the contract's PasswordIsWeak value taken as an integer.
        Assert.Equal(CInt(IPasswordService.Error.PasswordIsWeak), violation.Code)
        ' MinLength is still 8 because the fake returned before replacing Stored.
        Assert.Equal(8, FakePasswordService.Stored.MinLength)
    End Sub

    <Fact>
    Public Sub CustomColorIsCreatedUnderItsTextIdAndARefusedIdLeavesItUncreated()
        ' The colour maps are set in the test, since Mapper is global and reset by other classes
        ' in the collection.
        Mapper.Reset()
        Mapper.CreateMap(Of CustomColorDTO, CustomColorUIO).ReverseMap()

        ' With no ID set, Load gives a new colour for the arbiter to create.
        Dim refused As New CustomColorArbiter
        refused.Load()
        refused.InnerTarget.Id = "brand blue"
        refused.Save()
        refused.Commit()
        ' The refusal is kept on the arbiter under the contract's InvalidID code instead of being
        ' thrown.
        Assert.Equal("The id may not hold spaces.", refused.Errors.GetError(IColorService.Error.InvalidID).ErrorMessage)
        ' The arbiter still needs a create, because the add was refused and nothing was stored.
        Assert.True(refused.IsCreateRequired())

        ' A fresh arbiter is used, so nothing from the refused attempt carries over.
        Dim arbiter As New CustomColorArbiter
        arbiter.Load()
        arbiter.InnerTarget.Id = "brand-blue"
        arbiter.InnerTarget.LightValue = "#0000ff"
        arbiter.Save()
        arbiter.Commit()
        ' After the create, the arbiter's ID is the text id that was entered on the target.
        Assert.Equal("brand-blue", arbiter.ID)
        Assert.Equal("#0000ff", FakeColorService.Colors("brand-blue").LightValue)

        ' Loading again goes through LoadCustomColor with the arbiter's new ID, so this reads back
        ' the colour that was stored.
        arbiter.Load()
        Assert.Equal("#0000ff", arbiter.InnerTarget.LightValue)
    End Sub

End Class
