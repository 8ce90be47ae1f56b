' Read-only description of one toolbox entry: display name, icon and icon set, group, and the
' client script behind it. Values are fixed at construction, and subclasses may override the
' virtual getters to compute them instead.
Namespace Design
Public MustInherit Class ToolBoxItem
    Private ReadOnly m_name As String = Nothing
    Private ReadOnly m_icon As String = Nothing
    Private ReadOnly m_iconSet As String = Nothing
    Private ReadOnly m_group As String = Nothing
    Private ReadOnly m_script As String = Nothing
    ''' <summary>
    ''' A fresh GUID per instance; since ToolBox caches one instance per type, an item's ID stays
    ''' the same for the life of the process but changes on restart.
    ''' </summary>
    Private _ID As String= Guid.NewGuid.ToString

    Public Sub New(name As String, icon As String, group As String, script As String, Optional iconSet As String = "pdjs")
        m_name = name
        m_icon = icon
        m_group = group
        m_script = script
        m_iconSet = iconSet
    End Sub

    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property

    Public Overridable ReadOnly Property Name() As String
        Get
            Return m_name
        End Get
    End Property

    Public Overridable ReadOnly Property Icon() As String
        Get
            Return m_icon
        End Get
    End Property

    Public Overridable ReadOnly Property Group() As String
        Get
            Return m_group
        End Get
    End Property

    Public Overridable ReadOnly Property IconSet As String
        Get
            Return m_iconSet
        End Get
    End Property

    Public Overridable ReadOnly Property Script() As String
        Get
            Return m_script
        End Get
    End Property
End Class
End Namespace
