
'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend Class ElementNames
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LorroZa.Core.Canvas.ElementNames", GetType(ElementNames).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to BatchField.
    '''</summary>
    Friend Shared ReadOnly Property BatchField() As String
        Get
            Return ResourceManager.GetString("BatchField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to BooleanField.
    '''</summary>
    Friend Shared ReadOnly Property BooleanField() As String
        Get
            Return ResourceManager.GetString("BooleanField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ButtonElement.
    '''</summary>
    Friend Shared ReadOnly Property ButtonElement() As String
        Get
            Return ResourceManager.GetString("ButtonElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ChartElement.
    '''</summary>
    Friend Shared ReadOnly Property ChartElement() As String
        Get
            Return ResourceManager.GetString("ChartElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to DateField.
    '''</summary>
    Friend Shared ReadOnly Property DateField() As String
        Get
            Return ResourceManager.GetString("DateField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to DecimalField.
    '''</summary>
    Friend Shared ReadOnly Property DecimalField() As String
        Get
            Return ResourceManager.GetString("DecimalField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to DecisionButton.
    '''</summary>
    Friend Shared ReadOnly Property DecisionButton() As String
        Get
            Return ResourceManager.GetString("DecisionButton", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EllipseElement.
    '''</summary>
    Friend Shared ReadOnly Property EllipseElement() As String
        Get
            Return ResourceManager.GetString("EllipseElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityDescriptionField.
    '''</summary>
    Friend Shared ReadOnly Property EntityDescriptionField() As String
        Get
            Return ResourceManager.GetString("EntityDescriptionField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityField.
    '''</summary>
    Friend Shared ReadOnly Property EntityField() As String
        Get
            Return ResourceManager.GetString("EntityField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityIconField.
    '''</summary>
    Friend Shared ReadOnly Property EntityIconField() As String
        Get
            Return ResourceManager.GetString("EntityIconField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityNameField.
    '''</summary>
    Friend Shared ReadOnly Property EntityNameField() As String
        Get
            Return ResourceManager.GetString("EntityNameField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityParentField.
    '''</summary>
    Friend Shared ReadOnly Property EntityParentField() As String
        Get
            Return ResourceManager.GetString("EntityParentField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EntityProcessField.
    '''</summary>
    Friend Shared ReadOnly Property EntityProcessField() As String
        Get
            Return ResourceManager.GetString("EntityProcessField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to EventHistoryView.
    '''</summary>
    Friend Shared ReadOnly Property EventHistoryView() As String
        Get
            Return ResourceManager.GetString("EventHistoryView", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to FormButton.
    '''</summary>
    Friend Shared ReadOnly Property FormButton() As String
        Get
            Return ResourceManager.GetString("FormButton", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to HyperlinkElement.
    '''</summary>
    Friend Shared ReadOnly Property HyperlinkElement() As String
        Get
            Return ResourceManager.GetString("HyperlinkElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ImageButtonElement.
    '''</summary>
    Friend Shared ReadOnly Property ImageButtonElement() As String
        Get
            Return ResourceManager.GetString("ImageButtonElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to Int32Field.
    '''</summary>
    Friend Shared ReadOnly Property Int32Field() As String
        Get
            Return ResourceManager.GetString("Int32Field", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to Int64Field.
    '''</summary>
    Friend Shared ReadOnly Property Int64Field() As String
        Get
            Return ResourceManager.GetString("Int64Field", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to IsoscelesTriangle.
    '''</summary>
    Friend Shared ReadOnly Property IsoscelesTriangle() As String
        Get
            Return ResourceManager.GetString("IsoscelesTriangle", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to LineElement.
    '''</summary>
    Friend Shared ReadOnly Property LineElement() As String
        Get
            Return ResourceManager.GetString("LineElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to MarkupElement.
    '''</summary>
    Friend Shared ReadOnly Property MarkupElement() As String
        Get
            Return ResourceManager.GetString("MarkupElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to MultiSelectField.
    '''</summary>
    Friend Shared ReadOnly Property MultiSelectField() As String
        Get
            Return ResourceManager.GetString("MultiSelectField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ProcessDecisions.
    '''</summary>
    Friend Shared ReadOnly Property ProcessDecisions() As String
        Get
            Return ResourceManager.GetString("ProcessDecisions", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ProcessState.
    '''</summary>
    Friend Shared ReadOnly Property ProcessState() As String
        Get
            Return ResourceManager.GetString("ProcessState", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to ProcessView.
    '''</summary>
    Friend Shared ReadOnly Property ProcessView() As String
        Get
            Return ResourceManager.GetString("ProcessView", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to RectangleElement.
    '''</summary>
    Friend Shared ReadOnly Property RectangleElement() As String
        Get
            Return ResourceManager.GetString("RectangleElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to RightTriangle.
    '''</summary>
    Friend Shared ReadOnly Property RightTriangle() As String
        Get
            Return ResourceManager.GetString("RightTriangle", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to SingleSelectField.
    '''</summary>
    Friend Shared ReadOnly Property SingleSelectField() As String
        Get
            Return ResourceManager.GetString("SingleSelectField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to StringField.
    '''</summary>
    Friend Shared ReadOnly Property StringField() As String
        Get
            Return ResourceManager.GetString("StringField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to TextElement.
    '''</summary>
    Friend Shared ReadOnly Property TextElement() As String
        Get
            Return ResourceManager.GetString("TextElement", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to TextField.
    '''</summary>
    Friend Shared ReadOnly Property TextField() As String
        Get
            Return ResourceManager.GetString("TextField", resourceCulture)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized string similar to UserField.
    '''</summary>
    Friend Shared ReadOnly Property UserField() As String
        Get
            Return ResourceManager.GetString("UserField", resourceCulture)
        End Get
    End Property
End Class
