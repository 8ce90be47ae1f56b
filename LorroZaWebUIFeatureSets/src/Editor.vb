' Defines attributes that describe editors for features, and a string-keyed bag of editor
' settings. Editor sets default script and type names when constructed. MacroEditor, when
' activated against a feature, overwrites its type and feature names from that feature. It also
' builds a map from error codes to the camel-cased names of the feature properties that carry a
' MapErrorCodes attribute. EditorAttributes keeps boolean flags under reserved keys next to any
' custom entries and converts values when they are read.
Imports System.Reflection
Imports Sydatra.Client.Extensions

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public MustInherit Class Editor

    Inherits System.Attribute

    ''' <summary>
    ''' Script defaults to the attribute's own full type name, and the editor starts out as meeting
    ''' its load conditions.
    ''' </summary>
    Public Sub New()
        Type = Me.GetType.ToString
        MeetsLoadConditions = True
        Script = Me.GetType.FullName
    End Sub

    Public ReadOnly Property Attributes As New EditorAttributes

    Public Property Feature As String
    Public Property Script As String
    Public Property Uid As String
    Public Property Type As String

    ''' <summary>
    ''' Shadows Attribute.TypeId only to attach JsonIgnore, so JSON output of an editor leaves it
    ''' out; the value returned is the base one.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Shadows ReadOnly Property TypeId
        Get
            Return MyBase.TypeId
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public Property MeetsLoadConditions As Boolean

    ''' <summary>
    ''' Replaces Type with the feature's full type name and Feature with the camel-cased short class
    ''' name; Script is left as it was.
    ''' </summary>
    Protected Sub ActivateBase(feature As IFeature)
        Script = Script
        Type = feature.GetType.FullName
        Me.Feature = feature.GetType.Name.CamelCase
    End Sub

End Class

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public Class MacroEditor

    Inherits Editor

    ''' <summary>
    ''' Clearing Script lets Activate tell that no script was given and fall back to the feature's
    ''' full type name.
    ''' </summary>
    Public Sub New()
        Script = Nothing
    End Sub

    Private _primaryValue As String = Nothing
    Public Property PrimaryValue As String
        Get
            Return _primaryValue
        End Get
        Set(value As String)
            ' Nothing is stored as is, because CamelCase cannot be called on it.
            If value IsNot Nothing Then
                _primaryValue = value.CamelCase
            Else
                _primaryValue = value
            End If
        End Set
    End Property

    Public Property Description As String

    Public Sub Activate(feature As IFeature)
        ' A script set through a named argument on the attribute is kept; otherwise the feature's
        ' full type name is used.
        Script = If(Script, feature.GetType.FullName)
        Type = feature.GetType.FullName
        Me.Feature = feature.GetType.Name.CamelCase
        MapToErrorCodes(feature)
    End Sub

    ''' <summary>
    ''' Scans every public property of the feature for a MapErrorCodes attribute. If two properties
    ''' list the same code, the first one found keeps it, because existing keys are skipped.
    ''' </summary>
    Private Sub MapToErrorCodes(ByVal feature As IFeature)
        For Each [property] As Reflection.PropertyInfo In feature.GetType.GetProperties
            Dim attr As Editors.Modifiers.MapErrorCodes = [property].GetCustomAttribute(Of Editors.Modifiers.MapErrorCodes)()
            If attr IsNot Nothing Then
                For Each errorCode As Integer In attr.ErrorCodes
                    If Not MapToErrors.ContainsKey(errorCode) Then
                        MapToErrors.Add(errorCode, [property].Name.CamelCase)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The keys are boxed Integers, so a lookup must also pass an Integer: a Long 5 does not equal
    ''' an Integer 5 as an Object key.
    ''' </summary>
    Public Property MapToErrors As New Dictionary(Of Object, String)

End Class

Public Class EditorAttributes

    Inherits Dictionary(Of String, Object)

    ''' <summary>
    ''' A missing key gives Nothing, which is False for Boolean. IConvertible targets go through
    ''' Convert.ChangeType, so a stored string "True" reads back as True.
    ''' </summary>
    Public Shadows Function GetValue(Of T)(key As String) As T
        GetValue = Nothing
        If ContainsKey(key) Then
            If GetType(T).GetInterfaces.Contains(GetType(IConvertible)) Then
                GetValue = Convert.ChangeType(Me(key), GetType(T))
            Else
                GetValue = Me(key)
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds a new key or replaces the existing value, so it never fails on a repeated key as Add
    ''' would.
    ''' </summary>
    Public Sub SetValue(key As String, value As Object)
        If Not ContainsKey(key) Then
            Add(key, value)
        Else
            Me(key) = value
        End If
    End Sub

    ''' <summary>
    ''' Each flag lives under a reserved double-underscore key in the same dictionary, and a flag
    ''' that was never set reads as False.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return GetValue(Of Boolean)("__readonly__")
        End Get
        Set(value As Boolean)
            SetValue("__readonly__", value)
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return GetValue(Of Boolean)("__enabled__")
        End Get
        Set(value As Boolean)
            SetValue("__enabled__", value)
        End Set
    End Property

    Public Property Required As Boolean
        Get
            Return GetValue(Of Boolean)("__required__")
        End Get
        Set(value As Boolean)
            SetValue("__required__", value)
        End Set
    End Property

End Class
