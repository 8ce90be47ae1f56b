Imports System.Runtime.Serialization

Namespace Explorer
''' <summary>
''' Represents a collection of Extended Form properties.
''' </summary>
<DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Explorer")> _
Public NotInheritable Class FormProperties

#Region "Property Names"

    ''' <summary>
    ''' These strings are the keys stored in the XML. Renaming one leaves values already saved under
    ''' the old name unread.
    ''' </summary>
    Friend Const ALLOW_CREATE_ENTITY As String = "AllowCreateEntity"
    Friend Const DOUBLE_CLICK_MODE As String = "DoubleClickMode"
    Friend Const PROMPT_AFTER_CREATE As String = "PromptAfterCreate"
    Friend Const CUSTOM_URL As String = "CustomURL"
    Friend Const HIDE_NAVIGATION As String = "HideNavigation"
    Friend Const FILE_EXPLORER_MODE As String = "FileExplorerMode"
    Friend Const ALLOW_UPLOADS As String = "AllowUploads"

    Friend Const ALLOW_CREATE As String = "AllowCreateListData"
    Friend Const ALLOW_DELETE As String = "AllowDeleteListData"
    Friend Const ALLOW_UPDATE As String = "AllowUpdateListData"
    Friend Const USE_BUILTIN_VIEW As String = "UseBuiltInQueryView"

#End Region

    ''' <summary>
    ''' Kept identical to the DataContract namespace on this class.
    ''' </summary>
    Friend Const ExplorerNamespace As String = "http://schemas.datacontract.org/2004/07/LorroZa.Core.Explorer"

    ''' <summary>
    ''' Only this dictionary is serialized. Every typed accessor reads and writes it as strings.
    ''' </summary>
    <DataMember()> _
    Private ReadOnly _map As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Gets the Boolean value associated with the specified property name. The
    ''' default value is returned if the property is not present in the
    ''' collection.
    ''' </summary>
    ''' <param name="key">The name of the property to get.</param>
    ''' <param name="def">The default value if the property is not found.</param>
    ''' <returns>The Boolean value associated with the property.</returns>
    Default Public Property BooleanValue(key As String, Optional def As Boolean = False) As Boolean
        Get
            Dim str As String = Me.StringValue(key)
            ' A stored value other than "True" or "False" throws FormatException instead of
            ' falling back to def.
            Return If(str Is Nothing, def, Boolean.Parse(str))
        End Get
        Set(value As Boolean)
            ' Booleans are stored as "True" or "False".
            Me.StringValue(key) = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Gets the Integer value associated with the specified property name. The
    ''' default value is returned if the property is not present in the
    ''' collection.
    ''' </summary>
    ''' <param name="key">The name of the property to get.</param>
    ''' <param name="def">The default value if the property is not found.</param>
    ''' <returns>The Integer value associated with the property.</returns>
    Public Property IntValue(key As String, Optional def As Integer = Nothing) As Integer
        Get
            Dim str As String = Me.StringValue(key)
            ' The default def is 0. A stored value that is not an integer throws rather than
            ' returning def.
            Return If(str Is Nothing, def, Integer.Parse(str))
        End Get
        Set(value As Integer)
            Me.StringValue(key) = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Gets the String value associated with the specified property name. The
    ''' default value is returned if the property is not present in the
    ''' collection.
    ''' </summary>
    ''' <param name="key">The name of the property to get.</param>
    ''' <returns>The String value associated with the property.</returns>
    Public Property StringValue(key As String) As String
        Get
            Dim str As String = Nothing
            ' A missing key returns Nothing. Setting Nothing keeps the key, and it still counts
            ' toward Count, but the typed getters treat it as missing.
            _map.TryGetValue(key, str)
            Return str
        End Get
        Set(value As String)
            _map(key) = value
        End Set
    End Property

    Friend ReadOnly Property Count As Integer
        Get
            Return _map.Count
        End Get
    End Property

    ' hide constructor
    Friend Sub New()
    End Sub

    Public Function GetEnumValue(Of TEnum As Structure)(key As String, Optional def As TEnum? = Nothing) As TEnum

        Dim str As String = Me.StringValue(key)
        ' The default is used only when one is given and the stored value is missing or blank.
        ' With no default, a missing key reaches Enum.Parse as Nothing and throws. Names are
        ' matched case-insensitively.
        If def.HasValue AndAlso String.IsNullOrWhiteSpace(str) Then Return def.Value
        Return [Enum].Parse(GetType(TEnum), str, True)

    End Function

End Class
End Namespace
