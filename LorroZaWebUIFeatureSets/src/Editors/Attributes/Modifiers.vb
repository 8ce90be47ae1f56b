Imports System.Reflection

Namespace Editors.Modifiers

    ''' <summary>
    ''' The place of the editor among its feature's editors.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class Order
        Inherits EditorModifier

        Public Sub New(position As Integer)
            Me.Position = position
        End Sub

        Public ReadOnly Property Position As Integer

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__order", Position)
        End Sub
    End Class

    ''' <summary>
    ''' A modifier that holds always, or, given a member of the feature (property or function,
    ''' public or not) and a value, only while the member equals that value.
    ''' </summary>
    Public MustInherit Class ConditionalModifier
        Inherits EditorModifier

        Protected Sub New()
        End Sub

        Protected Sub New(memberName As String, value As Object)
            Me.MemberName = memberName
            Me.Value = value
        End Sub

        Public ReadOnly Property MemberName As String
        Public ReadOnly Property Value As Object

        Public Function IsMet(feature As IFeature) As Boolean
            If String.IsNullOrEmpty(MemberName) Then Return True
            Const flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
            Dim actual As Object
            Dim [property] = feature.GetType.GetProperty(MemberName, flags)
            If [property] IsNot Nothing Then
                actual = [property].GetValue(feature)
            Else
                Dim method = feature.GetType.GetMethod(MemberName, flags, Nothing, Type.EmptyTypes, Nothing)
                If method Is Nothing Then Throw New MissingMemberException(feature.GetType.FullName, MemberName)
                actual = method.Invoke(feature, Nothing)
            End If
            Return Object.Equals(actual, Value)
        End Function
    End Class

    ''' <summary>
    ''' Leaves the editor out, always or while the feature's member equals the value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
    Public Class Ignore
        Inherits ConditionalModifier

        Public Sub New()
        End Sub

        Public Sub New(memberName As String, value As Object)
            MyBase.New(memberName, value)
        End Sub

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            If IsMet(args.Feature) Then args.Editor.MeetsLoadConditions = False
        End Sub
    End Class

    ''' <summary>
    ''' Makes the editor read-only, always or while the feature's member equals the value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
    Public Class Lock
        Inherits ConditionalModifier

        Public Sub New()
        End Sub

        Public Sub New(memberName As String, value As Object)
            MyBase.New(memberName, value)
        End Sub

        ''' <summary>
        ''' Shown disabled rather than read-only.
        ''' </summary>
        Public Property Disabled As Boolean

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            If Not IsMet(args.Feature) Then Return
            args.Editor.Attributes.ReadOnly = True
            If Disabled Then args.Editor.Attributes.SetValue("__disabled__", True)
        End Sub
    End Class

    ''' <summary>
    ''' Marks the editor's value as one the client must have, always or while the feature's member equals the value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class Required
        Inherits ConditionalModifier

        Public Sub New()
        End Sub

        Public Sub New(memberName As String, value As Object)
            MyBase.New(memberName, value)
        End Sub

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            If IsMet(args.Feature) Then args.Editor.Attributes.Required = True
        End Sub
    End Class

    ''' <summary>
    ''' Whether a change of the editor's value posts the feature set back to the server.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class OnChangePostback
        Inherits EditorModifier

        Public Sub New(postback As Boolean)
            Me.Postback = postback
        End Sub

        Public ReadOnly Property Postback As Boolean

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__postback", Postback)
        End Sub
    End Class

    ''' <summary>
    ''' The editor's value is a length in HTML units (px, %, em...).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class HtmlUnitsAttribute
        Inherits EditorModifier

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__htmlUnits", True)
        End Sub
    End Class

End Namespace
