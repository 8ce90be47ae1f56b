Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports Sydatra.Logging
Imports LorroZa.Services.Canvas

Namespace Canvas
    ''' <summary>
    ''' Base class for all Canvas elements
    ''' </summary>
    <KnownType("GetKnownTypes")> _
    <DataContract(Namespace:="http://schemas.example/v6.0.0/canvas")> _
    Public MustInherit Class Element
        Implements ICollectionItem
        Implements IComponent

#Region " Fields "
        Private Shared ReadOnly KnownTypes As New HashSet(Of Type)
        Private Shared ReadOnly Log As Logger = LogManager.GetLogger(Of Element)()
#End Region

#Region " IComponent properties "
        <DataMember(Order:=0)>
        Public Property ID As Guid Implements ICollectionItem.ID
#End Region

        <DataMember(Order:=1)>
        Public Property Attributes As New Attributes Implements IComponent.Attributes
        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Dynamics As New DynamicPropertyList Implements IComponent.Dynamics

#Region " Public Properties "
        ''' <summary>
        ''' Collection of errors
        ''' </summary>
        Public Property Errors As List(Of ElementError)

        ''' <summary>
        ''' Returns True if the element has any errors.  This should really be True when an error of Severity.Error occurs,
        ''' but for speed we'll simply marker anything that complains as an error, since wenerally no element with Severity.Warning
        ''' will complain.
        ''' </summary>
        Public ReadOnly Property HasErrors() As Boolean
            Get
                ' Errors stays Nothing until the first AddError, so both Nothing and an empty list
                ' mean no errors.
                Return (Me.Errors IsNot Nothing) AndAlso (Me.Errors.Count > 0)
            End Get
        End Property

        ''' <summary>
        ''' Elements can be created unless a subclass overrides this.
        ''' </summary>
        Public Overridable ReadOnly Property IsCreatable As Boolean Implements ICollectionItem.IsCreatable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Elements cannot be destroyed unless a subclass overrides this.
        ''' </summary>
        Public Overridable ReadOnly Property IsDestroyable As Boolean Implements ICollectionItem.IsDestroyable
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Each new element gets a fresh ID. The other constructor keeps a given one.
        ''' </summary>
        Protected Sub New()
            Me.ID = Guid.NewGuid()
        End Sub
        Protected Sub New(ByVal id As Guid)
            Me.ID = id
        End Sub
#End Region

#Region " Public Functions "
        Public Sub AddError(ByVal msg As String)
            AddError(New ElementError(msg))
        End Sub
        Public Sub AddError(ByVal msg As String, ByVal ParamArray args As Object())
            AddError(New ElementError(msg, args))
        End Sub
        Public Sub AddError(ByVal code As Integer, ByVal msg As String, ByVal ParamArray args As Object())
            AddError(New ElementError(code, msg, args))
        End Sub
        Public Sub AddError(ByVal id As Guid, ByVal msg As String, ByVal ParamArray args As Object())
            AddError(New ElementError(id, msg, args))
        End Sub
        Public Sub AddError(ByVal id As Guid, ByVal code As Integer, ByVal msg As String, ByVal ParamArray args As Object())
            AddError(New ElementError(id, code, msg, args))
        End Sub

        Public Overridable Sub ClearCache(ByVal ctx As ICanvasContext)

        End Sub

        Public Overridable Sub Destroy() Implements ICollectionItem.Destroy

        End Sub
        ''' <summary>
        ''' Load the Canvas element for a live result set
        ''' </summary>
        Public Overridable Sub LoadActual(ByVal ctx As ICanvasContext)
            ' clear errors before every load
            ClearErrors()
        End Sub

        ''' <summary>
        ''' Loads the Canvas element for design.
        ''' </summary>
        Public Overridable Sub LoadDesign()
            ' clear errors before every load
            ClearErrors()
        End Sub

        Public Overridable Sub ResetDesign() Implements ICollectionItem.ResetDesign

        End Sub

        ''' <summary>
        ''' Save the canvas element
        ''' </summary>
        ''' <returns>True if the save was successful, false otherwise</returns>
        Public Overridable Function SaveDesign() As Boolean Implements ICollectionItem.SaveDesign
            Return True
        End Function

        ''' <summary>
        ''' Validate an element during a test.  Basic checks include validating variable dereferences.
        ''' </summary>
        Public Overridable Sub ValidateDesign()
            ' do the same thing as load for now
            LoadDesign()
        End Sub
#End Region

#Region " Shared Functions "
        Public Shared Sub RegisterKnownTypes()
            For Each Asm As Reflection.Assembly In CanvasElementAssemblyAttribute.GetAssemblies()
                For Each T In Asm.GetTypes(Of Element)()

                    ' The HashSet makes a repeated registration harmless.
                    KnownTypes.Add(T)
                    If Log.IsDebugEnabled Then
                        Log.DebugFormat("Registered {0}", T.FullName)
                    End If

                Next
            Next

        End Sub
#End Region

#Region " Non-Public Methods "
        Friend Function IsAllowed(ByVal type As CanvasType) As Boolean
            If AllowedTypesAttribute.IsAllowed(Me, type) Then
                Return True
            Else
                ' A disallowed element reports it through its own Errors as well as the return
                ' value.
                AddError(My.Resources.ELEMENT_NOT_ALLOWED)
                Return False
            End If
        End Function

        Friend Overridable Sub HashDesign(ByVal ihash As IncrementalHash)
            ' The ID goes in first, so two elements with equal properties still hash differently.
            ihash.Apply(Me.ID)
            HashProperties(ihash)
        End Sub

        ''' <summary>
        ''' Hash this instance against dynamic properties.
        ''' </summary>
        ''' <param name="ihash"></param>
        ''' <remarks>Inheriting classes with sub-elements should implement this.</remarks>
        Friend Overridable Sub HashDynamic(ByVal ihash As IncrementalHash)
            ' The dynamic hash also covers the ID and design properties, so any design change
            ' changes it too. Apply order matters to the result: ID, then properties, then dynamic
            ' properties.
            ihash.Apply(Me.ID)
            HashProperties(ihash)
            HashDynamicProperties(ihash)
        End Sub

        Friend Sub UpdateDynamics(ByVal cvars As CanvasVariableMap)
            For Each D In Me.Dynamics.GetServerProperties()
                ' A variable missing from the map leaves its property as it was.
                Dim cvar = cvars.GetValue(D.VariableID)
                If cvar IsNot Nothing Then
                    UpdateProperty(D, cvar)
                End If
            Next
        End Sub
#End Region

#Region " Protected Methods "
        Protected Sub ClearErrors()
            ' Errors may never have been created; in that case there is nothing to clear.
            If Me.Errors IsNot Nothing Then Me.Errors.Clear()
        End Sub

        ''' <summary>
        ''' Hash a designed instance.
        ''' </summary>
        ''' <param name="ihash"></param>
        ''' <remarks>Inheriting classes that want to hash specific properties should implement this.</remarks>
        Protected Overridable Sub HashProperties(ByVal ihash As IncrementalHash)
        End Sub

        ''' <summary>
        ''' Hash a dynamic instance.
        ''' </summary>
        ''' <param name="ihash"></param>
        ''' <remarks>Inheriting classes that want to hash specific properties should implement this.</remarks>
        Protected Overridable Sub HashDynamicProperties(ByVal ihash As IncrementalHash)

        End Sub

        Protected Function IsValid(ByVal ParamArray values As String()) As Boolean
            ' One marked-up value among the arguments fails the whole check and adds a single
            ' error.
            If values.ContainsMarkup Then
                AddError(My.Resources.ELEMENT_NOT_VALID)
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Copy a value from a live variable to a Dynamic Property
        ''' </summary>
        ''' <remarks>Note though that we always load the value assigned to the property, regardless of DynamicProperty.CanVariable</remarks>
        Protected Overridable Sub UpdateProperty(ByVal [dynamic] As DynamicProperty, ByVal cvar As CanvasVariable)
            ' In this base class the call only writes a debug line, and only for non-null values.
            If Log.IsDebugEnabled AndAlso cvar.Value IsNot Nothing Then
                Log.DebugFormat("Dynamic {0} = [{1}]", [dynamic].ServerPath, cvar.Value)
            End If
        End Sub
#End Region


#Region " Private Methods "
        Private Sub AddError(ByVal err As ElementError)
            ' The list is created on first use. Elements without errors carry no list.
            If Me.Errors Is Nothing Then Me.Errors = New List(Of ElementError)
            Me.Errors.Add(err)
        End Sub

        ''' <summary>
        ''' The serializer reads this set through the KnownType attribute. Element subclasses must
        ''' be registered before then or they cannot be serialized.
        ''' </summary>
        Private Shared Function GetKnownTypes() As IEnumerable(Of Type)
            Return KnownTypes
        End Function

        <OnDeserialized()> _
        Private Sub OnDeserialized(ByVal ctx As StreamingContext)
            ' DataContract deserialization runs no constructor or field initializer, so Dynamics
            ' would otherwise be Nothing after loading.
            If Me.Dynamics Is Nothing Then Me.Dynamics = New DynamicPropertyList
        End Sub

#End Region

    End Class

    <CollectionDataContract(Namespace:="http://schemas.example/v6.0.0/canvas")> _
    Public NotInheritable Class ElementCollection
        Inherits CollectionBase(Of Element)

        Friend Sub New()
        End Sub

        Friend Sub ClearCache(ByVal ctx As ICanvasContext)
            For Each E In Me
                E.ClearCache(ctx)
            Next
        End Sub

        Friend Function IsAllowed(ByVal type As CanvasType) As Boolean
            ' There is no early exit. Every element is checked, so each disallowed element records
            ' its own error, not only the first.
            Dim allowed = True
            For Each E In Me
                If E.IsAllowed(type) = False Then
                    allowed = False
                End If
            Next
            Return allowed
        End Function

        ''' <summary>
        ''' Load all Canvas elements for live data
        ''' </summary>
        Friend Sub LoadActual(ByVal ctx As ICanvasContext)
            For Each E In Me
                E.LoadActual(ctx)
            Next
        End Sub

        ''' <summary>
        ''' Load all Canvas elements for design
        ''' </summary>
        Friend Sub LoadDesign()
            For Each E In Me
                E.LoadDesign()
            Next
        End Sub

        ''' <summary>
        ''' Save all design elements
        ''' </summary>
        ''' <returns>True if the save was successful, false otherwise</returns>
        Public Function SaveDesign() As Boolean
            ' Every element's SaveDesign is called even after one fails. The result is False if
            ' any single save returned False.
            Dim saved As Boolean = True
            For Each Item In Me
                If Item.SaveDesign() = False Then
                    saved = False
                End If
            Next
            Return saved
        End Function

        ''' <summary>
        ''' Copy all element IDs
        ''' </summary>
        ''' <returns>A mapping of old ID to new ID</returns>
        Friend Function NewIDs() As Dictionary(Of String, String)
            ' The elements are copied out before Clear, so the loop below rebuilds the collection
            ' from the copy instead of enumerating the collection while changing it. Order is
            ' kept.
            Dim elems As List(Of Element) = Me.ToList()
            Dim map As New Dictionary(Of String, String)
            Me.Clear()
            For Each Elem In elems
                Dim oldID = Elem.ID.ToString()
                Elem.ID = Guid.NewGuid()
                ' Keys and values are GUID strings. For example, an element with ID A and new ID B
                ' gives the entry map("A") = "B".
                map(oldID) = Elem.ID.ToString()
                Me.Add(Elem)
            Next

            ' update group element references
            For Each G In Me.OfType(Of GroupElement)()
                G.UpdateIDs(map)
            Next

            Return map
        End Function

        Friend Sub UpdateDynamics(ByVal cvars As CanvasVariableMap)
            For Each E In Me
                E.UpdateDynamics(cvars)
            Next
        End Sub

        Friend Sub HashDesign(ByVal ihash As IncrementalHash)
            For Each E In Me
                E.HashDesign(ihash)
            Next
        End Sub

        Friend Sub HashDynamic(ByVal ihash As IncrementalHash)
            For Each E In Me
                E.HashDynamic(ihash)
            Next
        End Sub

    End Class

End Namespace
