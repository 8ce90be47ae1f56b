Imports AutoMapper
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets

''' <summary>
''' A canvas element as the designer's client receives it, mapped by CanvasMapping from the DTO
''' that the canvas service hands, and back; and its properties bound to canvas variables.
''' </summary>
<Collection("AutoMapper")>
Public Class CanvasMappingTests

    Private Shared ReadOnly Gate As New Object
    Private Shared Configured As Boolean

    ''' <summary>
    ''' The client's maps, added once beside the server's (CanvasDesignTests), as in the web application's one process:
    ''' the parts of its bin folder loaded, then every part's maps registered at the application's start.
    ''' </summary>
    Friend Shared Sub Configure()
        SyncLock Gate
            If Configured Then Return
            Sydatra.Core.Internals.AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            Sydatra.Client.Mapping.RegisterAll()
            Configured = True
        End SyncLock
    End Sub

    <Fact>
    Public Sub ElementDtoBecomesTheClientElementWithItsAttributesAsProperties()
        SyncLock Gate
            Configure()
            Dim id = Guid.NewGuid
            Dim variable = Guid.NewGuid
            Dim dto As New GroupDTO With {.ID = id}
            dto.Attributes.Add("X", "10")
            dto.Attributes.Add("Width", "300")
            dto.Attributes.Add("AnchorRight", "5")
            dto.Dynamics.Add(New DynamicPropertyDTO With {.VariableID = variable, .ClientPath = "x"})

            Dim element = Mapper.Map(Of ElementDTO, Element)(dto)

            Assert.Equal(id.ToString, element.ComponentID)
            Assert.Equal(10, element.X)
            Assert.Equal(300, element.Width)
            Assert.Equal(5, element.AnchorRight)
            Assert.Null(element.AnchorBottom)
            Assert.Equal(variable, element.Dynamics.Single.VariableId)
            Assert.Equal("x", element.Dynamics.Single.ClientPath)
        End SyncLock
    End Sub

    <Fact>
    Public Sub ClientElementGoesBackWithItsMarkedPropertiesAsAttributes()
        SyncLock Gate
            Configure()
            Dim id = Guid.NewGuid
            Dim element As New Element With {.ComponentID = id.ToString, .X = 7, .Height = 40}

            Dim dto = Mapper.Map(Of Element, ElementDTO)(element, New GroupDTO)

            Assert.Equal(id, dto.ID)
            Assert.Equal("7", dto.Attributes("X"))
            Assert.Equal("40", dto.Attributes("Height"))
            Assert.False(dto.Attributes.ContainsKey("Errors"))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the parts in the order given, then registers their maps as the application's start does; the maps then
    ''' carry a text field's id to its DTO. Runs in a domain of its own, whose mapper has no maps yet.
    ''' </summary>
    Public Class PartsLoadedInOrder
        Inherits MarshalByRefObject

        Public Sub Load(ParamArray parts As String())
            For Each part In parts
                Reflection.Assembly.Load(part)
            Next
        End Sub

        Public Function MappedId(id As String) As Guid
            Sydatra.Client.Mapping.RegisterAll()
            Return Mapper.Map(Of ElementDTO)(New Elements.Forms.TextField With {.ComponentID = id}).ID
        End Function
    End Class

    ''' <summary>
    ''' The web application may load the elements' part (LorroZaWebUICanvasElements) before the canvas part (LorroZaWebUICanvas) whose element map the
    ''' elements' maps include: an element's id still reaches its DTO.
    ''' </summary>
    <Fact>
    Public Sub AnElementKeepsItsIdWhenTheElementsPartLoadsFirst()
        Dim domain = AppDomain.CreateDomain("elements-first", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim parts = DirectCast(domain.CreateInstanceAndUnwrap(GetType(PartsLoadedInOrder).Assembly.FullName, GetType(PartsLoadedInOrder).FullName), PartsLoadedInOrder)
            parts.Load("LorroZaWebUICanvasElements", "LorroZaWebUICanvas")
            Dim id = Guid.NewGuid()
            Assert.Equal(id, parts.MappedId(id.ToString()))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub OnlyBoundPropertiesAreSavedToTheElement()
        Dim element As New Element
        Dim arbiter As New ElementArbiter(element) With {.InnerTarget = element}
        Dim feature As New ElementGeneral(New TargetContext(arbiter))

        feature.InitDynamics()
        Assert.Equal({"x", "y", "height", "width", "anchorBottom", "anchorRight"}, feature.Dynamics.Select(Function(d) d.ClientPath))
        Assert.Equal(GetType(Integer?).FullName, feature.Dynamics.Last.DataType)

        Dim variable = Guid.NewGuid
        feature.Dynamics.First.VariableId = variable
        feature.SaveDynamics()

        Assert.Equal("x", element.Dynamics.Single.ClientPath)
        Assert.Equal(variable, element.Dynamics.Single.VariableId)
    End Sub

    ''' <summary>
    ''' A chart's value field saved by its panel with no chart column known: its missing function is stored as a count.
    ''' </summary>
    <Fact>
    Public Sub AValueFieldWithoutAColumnIsSavedAsACount()
        Dim field As New Elements.Charts.ValueField With {.Name = "Total"}
        Dim feature As New Elements.Charts.ValueFieldGeneralFeature(New TargetContext(New JsonArbiter(field) With {.InnerTarget = field}))

        feature.Load()
        feature.Save()

        Assert.Equal("count", field.AggregateFunctionId)
        Assert.Equal("", field.AggregateFunctionName)
    End Sub

End Class
