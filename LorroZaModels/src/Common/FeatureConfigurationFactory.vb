' Builds a list of feature targets from the features.cfg.xml file under the client's application
' config folder, and gives each FeaturedObject that asks a FeatureConfiguration for the first
' target that matches its type. The private constructor reads and parses the XML when the shared
' Instance is first read, so the file is read once and later edits to it are not picked up.
' Parsing goes from the root to each target element, then its features, then its groups, and a
' group may only name features already parsed for the same target. FeatureTarget and FeatureInfo
' hold the parsed values, resolve type names lazily and create feature instances through
' reflection.
Imports System.Xml
Imports Sydatra.Client.Environment
Imports LorroZa.Core
Imports Newtonsoft.Json
Imports LorroZa.Core.Explorer
Imports LorroZa.Services

Namespace Common

    ''' <summary>
    ''' This class is an axiliary class for the FeaturedObject.  Its purpose is to store data about the FeaturedObject to be used in producing a FeatureConfiguration.
    ''' </summary>
    Public NotInheritable Class FeatureConfigurationFactory

        Private Shared _instance As FeatureConfigurationFactory = Nothing
        ''' <summary>
        ''' Targets are kept in document order, which matters because GetConfiguration returns the
        ''' first match.
        ''' </summary>
        Private _targets As New List(Of FeatureTarget)

        Private Const CONFIG_FILE As String = "features.cfg.xml"

        ''' <summary>
        ''' Loading runs here, so a missing or malformed file surfaces as an exception from the
        ''' first GetConfiguration call; _instance then stays Nothing and the next call tries again.
        ''' </summary>
        Private Sub New()
            LoadConfiguration()
        End Sub

        Private Shared ReadOnly Property Instance() As FeatureConfigurationFactory
            Get
                If _instance Is Nothing Then
                    _instance = New FeatureConfigurationFactory
                End If
                Return _instance
            End Get
        End Property

        Private ReadOnly Property Targets() As List(Of FeatureTarget)
            Get
                Return _targets
            End Get
        End Property

        ''' <summary>
        ''' Factory method for generating a configuration for a specified FeaturedObject
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        Public Shared Function [GetConfiguration](ByVal obj As FeaturedObject) As FeatureConfiguration
            Dim type As Type = obj.Type
            ' The first target in file order whose type is the object's type, a base class of it
            ' or an interface it implements wins. If a base-class target is listed before a
            ' derived-class target, a derived object gets the base configuration. If obj.Type is
            ' Nothing, IsAssignableFrom returns False for every target and the exception below is
            ' thrown.
            For Each t As FeatureTarget In Instance.Targets
                If t.Type.IsAssignableFrom(type) Then
                    Return New FeatureConfiguration(t)
                End If
            Next
            Throw New InvalidOperationException("No FeatureTarget found for '" & obj.TypeName & "'.")
        End Function

        Private Sub LoadConfiguration()

            ' The path is the client environment's resolved "~\application\config" folder joined
            ' with CONFIG_FILE; the Using block closes the reader even if parsing throws.
            Using r As XmlReader = System.Xml.XmlReader.Create(System.IO.Path.Combine(ClientEnvironment.ResolvePath("~\application\config"), CONFIG_FILE))
                ParseTargets(XDocument.Load(r).Root)
            End Using

        End Sub

        Private Sub ParseTargets(ByVal root As XElement)

            ' Features without their own script attribute get the root's defaultScript, or this
            ' fixed name when the root has none; a feature's own script attribute overrides
            ' either.
            Dim defaultScript As String = If(root.@defaultScript, "LorroZa.Types.Core.Feature")
            For Each t As XElement In root.Elements("target")
                ' Assembly and class stay strings here; the type is only resolved when
                ' FeatureTarget.Type is first read, so a bad name fails at lookup rather than at
                ' load.
                Dim target As New FeatureTarget(t.@assembly, t.@<class>)
                ' Features must be parsed before groups, because ParseGroups checks each group
                ' member against target.Features.
                ParseFeatures(t, target, defaultScript)
                ParseGroups(t, target)
                Targets.Add(target)
            Next

        End Sub

        Private Sub ParseFeatures(ByVal parent As XElement, ByVal target As FeatureTarget, ByVal defaultScript As String)

            For Each f As XElement In parent.Elements("features").Elements("feature")
                Dim feature As New FeatureInfo(f, defaultScript)
                ' This assigns through the indexer instead of calling Add, so a repeated feature
                ' id replaces the earlier entry and the last definition wins.
                target.Features(feature.FeatureID) = feature
            Next

        End Sub

        Private Sub ParseGroups(ByVal parent As XElement, ByVal target As FeatureTarget)

            For Each g As XElement In parent.Elements("groups").Elements("group")
                Dim group As New FeatureGroup(g.@name)
                For Each f As XElement In g.Elements("feature")
                    Dim featureName As String = f.@id
                    ' An id not among this target's features stops the whole load with
                    ' KeyNotFoundException.
                    If Not target.Features.ContainsKey(featureName) Then
                        Throw New KeyNotFoundException(String.Format("Feature '{0}' not found! (Group '{1}', Target '{2}')", featureName, group.Name, target.ClassName))
                    End If
                    group.Features.Add(featureName)
                Next
                target.Groups.Add(group)
            Next

        End Sub

    End Class

    Friend NotInheritable Class FeatureTarget

        Friend Sub New(ByVal assemblyName As String, ByVal className As String)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Private _assemblyName As String
        Friend Property AssemblyName() As String
            Get
                Return _assemblyName
            End Get
            Private Set(ByVal value As String)
                _assemblyName = value
            End Set
        End Property

        Private _className As String
        Friend Property ClassName() As String
            Get
                Return _className
            End Get
            Private Set(ByVal value As String)
                _className = value
            End Set
        End Property

        Friend Default ReadOnly Property Feature(ByVal featureId As String) As FeatureInfo
            Get
                Return Me.Features(featureId)
            End Get
        End Property

        Friend Default ReadOnly Property Feature(ByVal featureType As Type) As FeatureInfo
            Get
                Return GetFeatureInfo(featureType)
            End Get
        End Property

        Friend ReadOnly Property Features() As New Dictionary(Of String, FeatureInfo)

        Private _featureByType As New Dictionary(Of Type, FeatureInfo)

        Friend ReadOnly Property Groups() As New List(Of FeatureGroup)

        Private _type As Type
        Friend ReadOnly Property Type() As Type
            Get
                If _type Is Nothing Then
                    ' The assembly-qualified name is built from both parts, e.g. "Shop.Order" and
                    ' "Shop.Data" give "Shop.Order, Shop.Data". When Type.GetType cannot resolve
                    ' it, it returns Nothing, which is not cached, so the lookup repeats on every
                    ' read.
                    _type = System.Type.GetType(String.Format("{0}, {1}", ClassName, AssemblyName))
                End If
                Return _type
            End Get
        End Property

        Private Function GetFeatureInfo(ByVal featureType As Type) As FeatureInfo

            ' The feature's class attribute text is compared with FullName, so it matches only
            ' when written as the namespace-qualified name without an assembly part.
            For Each f As FeatureInfo In Features.Values
                If f.FeatureName = featureType.FullName Then
                    Return f
                End If
            Next
            Throw New InvalidOperationException("No FeatureInfo found for '" & featureType.Name & "'.")

        End Function

    End Class

    Public NotInheritable Class FeatureInfo

        Friend Sub New(ByVal node As XElement, ByVal defaultScript As String)
            FeatureID = node.@id
            ' The class attribute is kept verbatim. The next line resolves it without throwing, so
            ' FeatureType is Nothing when the name cannot be found, and that only shows when
            ' CreateFeature runs.
            FeatureName = node.@<class>
            FeatureType = Type.GetType(FeatureName, False)
            Script = If(node.@script, defaultScript)
            View = node.@view
        End Sub

        Private _featureID As String
        Public Property FeatureID() As String
            Get
                Return _featureID
            End Get
            Private Set(ByVal value As String)
                _featureID = value
            End Set
        End Property

        Private _featureName As String
        Public Property FeatureName() As String
            Get
                Return _featureName
            End Get
            Private Set(ByVal value As String)
                _featureName = value
            End Set
        End Property

        Private _featureType As Type
        Public Property FeatureType() As Type
            Get
                Return _featureType
            End Get
            Private Set(ByVal value As Type)
                _featureType = value
            End Set
        End Property

        Private _view As String
        Public Property View() As String
            Get
                Return _view
            End Get
            Private Set(ByVal value As String)
                _view = value
            End Set
        End Property

        Private _script As String
        Public Property Script() As String
            Get
                Return _script
            End Get
            Private Set(ByVal value As String)
                _script = value
            End Set
        End Property

        Friend Function CreateFeature(ByVal obj As FeaturedObject) As Feature
            Try
                ' Any failure in creating, casting or SetReference, including a Nothing
                ' FeatureType, ends in the generic exception below, which names the class but not
                ' the cause.
                Dim ret As Feature = CType(Activator.CreateInstance(FeatureType), Feature)
                ret.SetReference(obj)
                Return ret
            Catch ex As Exception
                Throw New Exception("Unable to load feature type """ & FeatureName & """.")
            End Try
        End Function

        Friend Function IsTargetSupported(ByVal type As Type) As Boolean
            ' The first generic argument of the feature class's direct base is read. For example,
            ' a base closed over Order supports Order and its subclasses. The direct base must be
            ' generic, or indexing its empty argument array throws.
            Return FeatureType.BaseType.GetGenericArguments(0).IsAssignableFrom(type)
        End Function

    End Class


End Namespace
