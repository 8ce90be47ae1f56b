Imports System.Runtime.Serialization

Namespace Themes

    ''' <summary>
    ''' Represents a theme color contained within a <see cref="Theme"/>.
    ''' </summary>
    ''' 
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core")>
    Public NotInheritable Class ThemeColor

        ''' <summary>
        ''' Custom ID prefix
        ''' </summary>
        Public Const CUSTOM_PREFIX As String = "visiv-custom-"

        ''' <summary>
        ''' Gets or sets the color ID
        ''' </summary>
        ''' 
        <DataMember(Order:=1)>
        Public Property ID As String


        ''' <summary>
        ''' Gets or sets the color name
        ''' </summary>
        ''' 
        <DataMember(Order:=2)>
        Public Property Name As String


        ''' <summary>
        ''' Gets or sets the category
        ''' </summary>
        ''' 
        <DataMember(Order:=3, EmitDefaultValue:=False)>
        Public Property Category As String


        ''' <summary>
        ''' Gets or sets the group
        ''' </summary>
        ''' 
        <DataMember(Order:=4, EmitDefaultValue:=False)>
        Public Property Group As String


        ''' <summary>
        ''' Gets or sets the description
        ''' </summary>
        ''' 
        <DataMember(Order:=5, EmitDefaultValue:=False)>
        Public Property Description As String


        ''' <summary>
        ''' Gets or sets the value indicating that the color should display
        ''' an option allowing it to derive from the theme color defined color ID.
        ''' </summary>
        ''' 
        <DataMember(Order:=6, EmitDefaultValue:=False)>
        Public Property AllowTheme As Boolean


        ''' <summary>
        ''' Gets or sets the value indicating whether 'transparent' should 
        ''' be shown for the color.
        ''' </summary>
        ''' 
        <DataMember(Order:=7, EmitDefaultValue:=False)>
        Public Property AllowTransparent As Boolean


        ''' <summary>
        ''' Gets or sets the value indicating if the color can be assigned any value other than
        ''' <c>null</c> or the default value. This property is ignored if <see cref="AllowTheme"/>
        ''' or <see cref="AllowTransparent"/> is <c>true</c>.
        ''' </summary>
        ''' 
        <DataMember(Order:=8, EmitDefaultValue:=False)>
        Public Property IsAssignable As Boolean


        ''' <summary>
        ''' Gets or sets the value indicating if the color is a custom defined color
        ''' </summary>
        ''' 
        <DataMember(Order:=9, EmitDefaultValue:=False)>
        Public Property IsCustom As Boolean


        ''' <summary>
        ''' Gets or sets the value indicating if a color is required.
        ''' </summary>
        ''' 
        <DataMember(Order:=10, EmitDefaultValue:=False)>
        Public Property IsRequired As Boolean


        ''' <summary>
        ''' Gets or sets the default value
        ''' </summary>
        ''' 
        <DataMember(Order:=11, EmitDefaultValue:=False)>
        Public Property Value As String


        ''' <summary>
        ''' Gets or sets the default dark theme value
        ''' </summary>
        ''' 
        <DataMember(Order:=12, EmitDefaultValue:=False)>
        Public Property DarkValue As String


        ''' <summary>
        ''' Gets or sets the default light theme value
        ''' </summary>
        ''' 
        <DataMember(Order:=13, EmitDefaultValue:=False)>
        Public Property LightValue As String


        ''' <summary>
        ''' Gets the corresponding unique ID for the <see cref="ID"/> property
        ''' </summary>
        ''' 
        Public ReadOnly Property UniqueID As String
            Get
                If IsCustom Then
                    ' The prefix keeps a custom color apart from a built-in color with the same ID
                    ' text. For example, custom "accent" becomes "visiv-custom-accent".
                    Return CUSTOM_PREFIX & ID
                End If
                Return ID
            End Get
        End Property


        ''' <summary>
        ''' Gets a unique name for the color
        ''' </summary>
        ''' 
        Public ReadOnly Property UniqueName As String
            Get
                Dim padding As String = " "
                ' Blank parts are dropped before joining, so no double spaces appear. For example,
                ' Group "Header", no Category and Name "Text" gives "Header Text". If all parts
                ' are blank, the result is "".
                Dim parts = New String() {Group, Category, Name}
                Return String.Join(padding, From v In parts Where Not String.IsNullOrWhiteSpace(v))
            End Get
        End Property


        ''' <summary>
        ''' This runs after the serializer has filled the members. Flags written with
        ''' EmitDefaultValue False are absent when false, so this restores them for the "Custom"
        ''' group.
        ''' </summary>
        <OnDeserialized>
        Private Sub OnDeserialized(ctx As StreamingContext)
            ' Just an edge case failsafe.
            If String.Equals(Group, "Custom") Then
                ' The match is case-sensitive, so "custom" is not affected. The flags are only
                ' ever set here, never cleared.
                IsAssignable = True
                IsCustom = True
            End If
        End Sub

    End Class

End Namespace
