Namespace Common
''' <summary>
''' Implements functionality to render and process an editor for a FeaturedObject.
''' </summary>
Public Class FeaturedObjectEditor

#Region "Properties"

    Enum DisplayType
        Panelbar
        Sidebar
        Tabbed
        NoGroups
        PopupListProperties
    End Enum

    Public Property FeaturedObject As FeaturedObject

    Public Property IsDialog As Boolean

    Public Property Display As DisplayType


    Public ReadOnly Property Encoding As String
        Get
            ' Switches to multipart/form-data when the object carries the RequiresMultiPartForm
            ' feature attribute; otherwise the URL-encoded form body is used.
            If Me.FeaturedObject.HasFeatureAttribute(Of RequiresMultiPartForm) = True Then
                Return "multipart/form-data"
            Else
                Return "application/x-www-form-urlencoded"
            End If
        End Get
    End Property

    Public Shared ReadOnly Property View As String
        Get
            Return "~/Views/Common/Features/FeaturedObjectEditor.vbhtml"
        End Get
    End Property

    ''' <summary>
    ''' A new GUID per instance keeps several editors on one page distinct.
    ''' </summary>
    Public Property ViewId As String = Guid.NewGuid.ToString

#End Region

#Region "Methods"

    Sub New()
    End Sub

    Sub New(obj As FeaturedObject, Optional isDialog As Boolean = True)
        Me.FeaturedObject = obj
        Me.IsDialog = isDialog
        ' Dialogs default to Sidebar and pages to Panelbar; Tabbed and NoGroups are only used by
        ' setting Display afterward.
        Me.Display = If(isDialog = True, DisplayType.Sidebar, DisplayType.Panelbar)

        ' This is an overridable call in a constructor, so a subclass override runs before the
        ' subclass constructor body and cannot rely on state set there.
        Me.Populate()
    End Sub

    Sub New(type As System.Type, id As Integer?, Optional isDialog As Boolean = True)
        Me.FeaturedObject = New FeaturedObject(type, id)
        Me.IsDialog = isDialog
        Me.Display = If(isDialog = True, DisplayType.Sidebar, DisplayType.Panelbar)

        Me.Populate()
    End Sub


    ''' <summary>
    ''' Create the target, set its values based on the input entity, and save it.  This ensures its ID is set in the edit form.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Create()
        Me.FeaturedObject.Create()
        Me.FeaturedObject.Save()
    End Sub

    Public Overridable Sub Populate()
    End Sub

    Public Overridable Sub Save()
        Me.FeaturedObject.Save()
    End Sub

#End Region

End Class

End Namespace
