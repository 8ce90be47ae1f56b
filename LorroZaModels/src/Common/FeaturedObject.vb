' Wraps a target object, named by type and optional ID, together with the features and groups that
' its matching configuration supplies. The public type constructor populates at once, the
' parameterless one marks the object as already populated, and the protected one defers. Populate,
' Save, Validate and the client data builders go through the features in list order. The target
' and the JSON Data payload are each turned into objects lazily and cached.
Imports LorroZa.Core
Imports Newtonsoft.Json
Imports System.Reflection
Imports Sydatra.Core
Imports Sydatra.Client.Environment
Imports Sydatra.Client
Imports LorroZa.Core.Explorer
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports Sydatra.Client.UI.Forms

Namespace Common

	Public Class FeaturedObject
		Implements LorroZa.Web.IRuleValidator


		''' <summary>
		''' Constructor used for deserialization
		''' </summary>
		Public Sub New()
			' Marking the object as populated means Populate never reaches the configuration for
			' an object built this way.
			IsPopulated = True
		End Sub
		
		Public Sub New(ByVal type As Type, ByVal id as Integer?)
			Me.ID = id
			Me.TypeName = type.FullName
			Populate()
		End Sub

		''' <summary>
		''' IsPopulated stays False and ID stays empty, so GetTarget relies on objectLoader and
		''' Populate still has work to do. Data becomes the JSON form of data, or stays Nothing.
		''' </summary>
		Protected Sub New (
			ByVal type As Type,
			ByVal data As Object,
			ByVal objectLoader As Func(Of FeaturedObject, Object))

			Me.TypeName = type.FullName
			If data IsNot Nothing
				Me.Data = New JavaScriptSerializer().Serialize(data)
			End If
			Me._objectLoader = objectLoader
		End Sub

		Private _configuration As FeatureConfiguration
		Public ReadOnly Property Configuration As FeatureConfiguration
            Get
                If _configuration Is Nothing Then
                    ' Throws InvalidOperationException when no configured target matches Type.
                    _configuration = FeatureConfigurationFactory.GetConfiguration(Me)
                End If
                Return _configuration
            End Get
        End Property

		Public ReadOnly Property Binding As String
			Get
				' Uses the runtime class, so a subclass reports its own name.
				Return Me.GetType.FullName()
			End Get
		End Property
		
        Private _object As Object
        Private _objectLoader As Func(Of FeaturedObject, Object)
        Private _objectType As System.Type

	    
		Public Property [Data] As String
		Private _DataObject As Object
		Public Property DataObject As Object
			Get
				Return Me._DataObject
			End Get
			Set(value As Object)
				Me._DataObject = Value
			End Set
		End Property
	    
		Public Property Features As New List(Of Feature)
		Public Property Groups As New List(Of FeatureGroup)
		
		Public ReadOnly Property HasTarget As Boolean
		    Get
		        Return ID.HasValue
		    End Get
		End Property

	    Public Property ID As Integer?
	    Public Property IsPopulated As Boolean = False
        Public ReadOnly Property Type As System.Type
            Get
                If Me._objectType Is Nothing Then
                    ' A type that cannot be found yields Nothing, which is not cached, so the
                    ' lookup repeats on each read.
                    Me._objectType = ClientEnvironment.Assemblies.GetType(TypeName, False)
                End If
                Return Me._objectType
            End Get
        End Property
	    Public Property TypeName As String

		Public Overridable Sub Create()
			' The first feature in list order that implements IObjectCreator creates the object,
			' and the integer it returns becomes ID.
			Me.ID = GetObjectCreator().Create()
		End Sub

		Private Function GetObjectCreator() As IObjectCreator
			For Each f As Feature in Features
				If GetType(IObjectCreator).IsAssignableFrom(f.GetType())
					Return CType(f, IObjectCreator)
				End If
			Next
			Throw New InvalidOperationException("None of the Features implement IObjectCreator!")
		End Function 

		Public Interface IObjectCreator
			Function Create() As Integer
		End Interface


		Public Overridable Function GetClientInitData As Dictionary(Of String, Object)
		    Dim collection As New Dictionary(Of String, Object)
		    Dim featureData As Dictionary(Of String, Object)
		    Dim featureId = String.Empty
		    
		    For Each feat In Me.Features
		        featureData = feat.GetClientInitData()
		        featureId = feat.FeatureID
		        ' Features returning empty data are left out. The key is FeatureID with only its
		        ' first letter lowercased, e.g. "Notes" becomes "notes". An empty FeatureID makes
		        ' Substring throw, and two ids that differ only in that letter's case make Add
		        ' throw ArgumentException.
		        If (featureData.Keys.Count > 0) Then
					featureId = featureId.Substring(0, 1).ToLower() & featureId.Substring(1)
		            collection.Add(featureId, featureData)
		        End If
		    Next
		    Return collection
		End Function
		
		Public Overridable Function GetClientResultData As Dictionary(Of String, Object)
		    Dim collection As New Dictionary(Of String, Object)
            Dim featureData As Dictionary(Of String, Object)
		    Dim featureId = String.Empty
		    
            For Each feat In Me.Features
		        featureData = feat.GetClientResultData()
		        featureId = feat.FeatureID
	            ' Same skipping and keying as GetClientInitData, but built from each feature's
	            ' result data.
	            If (featureData.Keys.Count > 0) Then
		            featureId = featureId.Substring(0, 1).ToLower() & featureId.Substring(1)
                    collection.Add(featureId, featureData)
	            End If
            Next
	        Return collection
        End Function
		
		Public Function GetData() as Object
			If (Me.DataObject is Nothing) Then
				' Whichever GetData overload runs first fills DataObject. Later untyped calls reuse
				' that object; a typed call reuses it only when it is of the asked type.
				Me.DataObject = New JavaScriptSerializer().DeserializeObject(Me.Data)
			End If 
			Return Me.DataObject
        End Function

		Public Function GetData(Of T)() As T
			' This is also true when DataObject is Nothing. A cached object of another type,
			' including one left by the untyped GetData, is replaced, so the two overloads can
			' overwrite each other's cache.
			If Not (TypeOf Me.DataObject Is T) Then
				Me.DataObject = New JavaScriptSerializer().Deserialize(Of T)(Me.Data)
			End If 
			Return CType(Me.DataObject, T)
        End Function

        Public Function GetTarget() As Object
            ' A loaded target is cached, and a loader takes precedence over the session. With
            ' neither a loader nor an ID, Nothing is returned and loading is tried again on the
            ' next call.
            If (Me._object Is Nothing) Then
                If (Me._objectLoader Is Nothing) Then
                    If (Me.ID.HasValue) Then
                        Me._object = CurrentSession.Load(Me.Type, Me.ID.Value)
                    End If
                Else
                    Me._object = Me._objectLoader.Invoke(Me)
                End If
            End If
            Return Me._object
        End Function

	    Public Overridable Sub Populate() 
			If Not (Me.IsPopulated)
			    ' Configuration.Populate runs before Features and Groups are read from it.
			    ' IsPopulated is set only after every feature has populated, so an exception
			    ' leaves the object to be populated again on the next call.
			    Me.Configuration.Populate(Me)
			    Me.Features = Me.Configuration.Features
			    Me.Groups = Me.Configuration.Groups
			    For Each feat In Me.Features
			        feat.Populate()
                Next
			    Me.IsPopulated = True
			End If 
        End Sub
		
		Public Overridable Sub Save()
			For Each feat In Me.Features
				feat.Save()
			Next
		End Sub

        Public Function HasFeatureAttribute(Of T)() as Boolean
            Dim ret As Boolean = false
            For Each feat In Me.Features
                ' Inherited attributes count because of the True argument, and the loop stops at
                ' the first feature whose class carries T.
                Dim attributes = feat.GetType().GetCustomAttributes(GetType(T), True)
                If (attributes.Length > 0)
                    ret = True
                    Exit For
                End If
			Next
            Return ret
        End Function
		
		Public Sub Validate() Implements Web.IRuleValidator.Validate
            For Each feat in Me.Features
                feat.Validate()
            Next
        End Sub
		
	End Class

End Namespace
