Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Core.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ELEMENT_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ELEMENT_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ELEMENT_NOT_VALID() As String
            Get
                Return ResourceManager.GetString("ELEMENT_NOT_VALID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAX_USERS_EXCEEDED_FULL() As String
            Get
                Return ResourceManager.GetString("MAX_USERS_EXCEEDED_FULL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAX_USERS_EXCEEDED_READONLY() As String
            Get
                Return ResourceManager.GetString("MAX_USERS_EXCEEDED_READONLY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_1() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_2() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_CHAR() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_CHAR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_CHARS() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_CHARS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_DIGIT() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_DIGIT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_LOWER() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_LOWER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_SPECIAL() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_SPECIAL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PASSWORD_POLICY_UPPER() As String
            Get
                Return ResourceManager.GetString("PASSWORD_POLICY_UPPER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TAG_PATTERN() As String
            Get
                Return ResourceManager.GetString("TAG_PATTERN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VAR_PATTERN() As String
            Get
                Return ResourceManager.GetString("VAR_PATTERN", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
