' Provides the common base for features attached to a FeaturedObject. SetReference must be called
' first, because every property except Binding and Serializer reads through FeaturedObject. The
' feature's ID, script and view come from a FeatureInfo that the object's configuration looks up
' by this instance's runtime type, fetched once and cached. Subclasses override Populate, Save,
' Validate, MeetsLoadConditions and the client data methods, and FeatureConfiguration keeps only
' instances whose MeetsLoadConditions returns True. Feature(Of T) adds a typed, lazily fetched
' target.
Imports System.Web.Script.Serialization

Namespace Common

''' <summary>
''' All Feature classes should inherit from this base class.
''' </summary>
Public MustInherit Class Feature

#Region "Fields"

    ''' <summary>
    ''' Stays Nothing until FeatureInfo is first read, then holds the looked-up metadata.
    ''' </summary>
    Private _featureInfo As FeatureInfo
    Private _featuredObject As FeaturedObject
    ''' <summary>
    ''' Each feature instance owns its own serializer, which subclasses reach through the Serializer
    ''' property.
    ''' </summary>
    Private _serializer As New JavaScriptSerializer

#End Region

#Region "Properties"

    Public Property FeaturedObject As FeaturedObject
        Get
            Return _featuredObject
        End Get
        Private Set(value As FeaturedObject)
            _featuredObject = value
        End Set
    End Property


    Public ReadOnly Property Binding As String
        Get
            ' Uses the runtime type, so each subclass reports its own fully qualified name rather
            ' than Feature's.
            Return Me.GetType.FullName
        End Get
    End Property

    Public ReadOnly Property FeatureID As String
        Get
            Return Me.FeatureInfo.FeatureID
        End Get
    End Property

    Public ReadOnly Property FeatureScript As String
        Get
            Return Me.FeatureInfo.Script
        End Get
    End Property

    Public ReadOnly Property FeatureType As String
        Get
            ' Dots become underscores, so a target class name "A.B.C" gives "A_B_C".
            Return Me.FeaturedObject.Configuration.Target.ClassName.Replace("."c, "_"c)
        End Get
    End Property

    Public ReadOnly Property FeatureView As String
        Get
            Return Me.FeatureInfo.View
        End Get
    End Property

    Protected ReadOnly Property FeatureInfo As FeatureInfo
        Get
            ' The lookup is keyed on the concrete subclass type, and FeaturedObject must already
            ' be set by SetReference.
            If _featureInfo Is Nothing Then
                _featureInfo = Me.FeaturedObject.Configuration.GetFeatureInfo(Me.GetType)
            End If
            Return _featureInfo
        End Get
    End Property

    Protected ReadOnly Property HasTarget As Boolean
        Get
            Return Me.FeaturedObject.HasTarget
        End Get
    End Property

    Protected ReadOnly Property Serializer As JavaScriptSerializer
        Get
            Return _serializer
        End Get
    End Property

#End Region

#Region "Methods"

    Public Overridable Sub Populate()
    End Sub

    Public Overridable Sub Save()
    End Sub

    ''' <summary>
    ''' Determines whether certain criteria are met to enable loading of this feature.
    ''' </summary>
    ''' <remarks>This is designed to be optionally overriden by inheritors.  Performs no checks by default.</remarks>
    Public Overridable Function MeetsLoadConditions() As Boolean
        ' Returning True lets FeatureConfiguration.SelectFeatures keep every supported feature
        ' unless a subclass overrides this.
        Return True
    End Function

    Public Overridable Function GetClientInitData() As Dictionary(Of String, Object)
        ' A new dictionary is returned on each call, so an override may add entries to it.
        Return New Dictionary(Of String, Object)
    End Function


    Public Overridable Function GetClientResultData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)
    End Function


    ''' <summary>
    ''' This is the only way to set FeaturedObject, because its setter is private.
    ''' </summary>
    Public Sub SetReference(obj As FeaturedObject)
        Me.FeaturedObject = obj
    End Sub

    ''' <summary>
    ''' Validates raw input data against the target.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Validate()
    End Sub

#End Region

End Class

''' <summary>
''' T is the type of the target object that subclasses work with through Target.
''' </summary>
Public MustInherit Class Feature(Of T)
    Inherits Feature

#Region "Fields"

    Private _target As T

#End Region

#Region "Properties"

    Protected ReadOnly Property Target As T
        Get
            ' The target is fetched on first use and cached, and a Nothing result is fetched again
            ' on the next read.
            If _target Is Nothing Then
                _target = Me.FeaturedObject.GetTarget
            End If

            Return _target
        End Get
    End Property

#End Region

End Class

End Namespace
