Imports System.Reflection
Imports AutoMapper
Imports Sydatra.Client.Serialization

''' <summary>
''' Shared helpers for the attribute mappers. The type map for the pair is looked up once per
''' instance, at construction.
''' </summary>
Public Class AttributeMapper(Of TSource, TDestination)
    Public Sub New()
        _map = Mapper.FindTypeMapFor(Of TSource, TDestination)
    End Sub

    Private _map As TypeMap
    Public ReadOnly Property TypeMap As TypeMap
        Get
            Return _map
        End Get
    End Property

    ''' <summary>
    ''' Accepts Nothing because GetProperty returns Nothing for a name the type lacks.
    ''' </summary>
    Protected Function ExistsAndIsWriteable(info As PropertyInfo) As Boolean
        Return (Not info Is Nothing) AndAlso (info.CanWrite)
    End Function

    Protected Function PropertyMapsToAttribute(info As PropertyInfo) As Boolean
        Dim attr = info.GetCustomAttribute(Of MapsToAttributeAttribute)()
        Dim noattr = attr Is Nothing

        Return (Not noattr)
    End Function

    ''' <summary>
    ''' Only CLR primitives and String take the ToString path. Decimal, DateTime, enums and
    ''' nullable types are not primitive, so they are stored as JSON instead.
    ''' </summary>
    Protected Function IsPrimitiveOrString(info As PropertyInfo) As Boolean
        Return info.PropertyType.IsPrimitive OrElse info.PropertyType.Equals(GetType(String))
    End Function

    ''' <summary>
    ''' True only when both mapped types have a property of this name whose type equals the
    ''' given property's type.
    ''' </summary>
    Protected Function IsCommonProperty(info As PropertyInfo) As Boolean
        Dim dest = TypeMap.DestinationType.GetProperty(info.Name)
        Dim source = TypeMap.SourceType.GetProperty(info.Name)
        Return Not (dest Is Nothing) AndAlso Not (source Is Nothing) AndAlso
            dest.PropertyType.Equals(info.PropertyType) AndAlso
            source.PropertyType.Equals(info.PropertyType)
    End Function


    ''' <summary>
    ''' Nothing stays Nothing rather than becoming an empty string, so reading it back also
    ''' yields Nothing.
    ''' </summary>
    Protected Function ConvertPrimitiveValueToString(value As Object) As String
        If value Is Nothing Then Return Nothing

        Return value.ToString()
    End Function

    Protected Function ConvertObjectValueToString(value As Object) As String
        If value Is Nothing Then Return Nothing

        Return JsonNet.Encode(value)
    End Function


    ''' <summary>
    ''' This mirrors ConvertPrimitiveValueToString. Both ToString and ChangeType use the current
    ''' culture, so text written under one culture may not parse the same under another.
    ''' </summary>
    Protected Function ConvertStringToPrimitiveValue(value As String, info As PropertyInfo) As Object
        If value Is Nothing Then Return Nothing

        Return Convert.ChangeType(value, info.PropertyType)
    End Function

    ''' <summary>
    ''' Counterpart of ConvertObjectValueToString. The declared property type decides what the
    ''' JSON is decoded into.
    ''' </summary>
    Protected Function ConvertStringToObjectValue(value As String, info As PropertyInfo) As Object
        If value Is Nothing Then Return Nothing

        Return JsonNet.Decode(value, info.PropertyType)
    End Function

End Class

''' <summary>
''' Extension to AutoMapper to assign map a specified source property to the IHasAttributes.Attributes
''' of the destination object.  Intended to go hand-in-hand with MapFromAttributes
''' </summary>
''' <typeparam name="TDestination">asserted that TDestination is IHasAttributes</typeparam>
Public Class MapToAttribute(Of TSource, TDestination As Services.Canvas.IHasAttributes)
    Inherits AttributeMapper(Of TSource, TDestination)
    ''' <summary>
    ''' Performs the mapping, assigning the specified source property value
    ''' to the specified entry in the IHasAttributes.Attributes collection
    ''' on the destination object.
    ''' </summary>
    ''' <param name="source">Source Model</param>
    ''' <param name="destination">Destination Model (Must be IHasAttributes)</param>
    Public Sub Process(propertyName As String, source As TSource, destination As TDestination)
        ' Because multiple sources can be mapped to one destination, some of
        ' them might not have the attributes in question.  So we can't just assign
        ' values here like we can in the IMappingAction or the destination would
        ' overwrite everything else with nulls.  In case the desired value does
        ' not exist in the current source object, we leave the destination value
        ' untouched.
        Dim info = source.GetType.GetProperty(propertyName)
        ' The property is looked up on the runtime type, so properties of a derived source are
        ' found. A missing or read-only property writes nothing.
        Dim value As Object = Nothing

        If ExistsAndIsWriteable(info) Then
            value = info.GetValue(source, Nothing)
            If IsPrimitiveOrString(info) Then
                destination.Attributes.Add(info.Name, ConvertPrimitiveValueToString(value))
            Else
                destination.Attributes.Add(info.Name, ConvertObjectValueToString(value))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new instance on every call, so the type map is looked up again each time.
    ''' </summary>
    Public Shared Function GetMapper() As MapToAttribute(Of TSource, TDestination)
        Return New MapToAttribute(Of TSource, TDestination)
    End Function
End Class

''' <summary>
''' Extension to AutoMapper to copy all values from the IHasAttributes.Attributes collection 
''' of the source model re-hydrating values into properties of the destination model.  Intended
''' to be paired with MapToAttributes
''' </summary>
''' <typeparam name="TSource">source model (asserted that it is IHasAttributes)</typeparam>
Public Class MapFromAttributes(Of TSource As Services.Canvas.IHasAttributes, TDestination)
    Inherits AttributeMapper(Of TSource, TDestination)
    Implements IMappingAction(Of TSource, TDestination)

    ''' <summary>
    ''' Only destination properties that AutoMapper left unmapped are filled, and only those
    ''' whose name is a key in the source attributes. All other properties keep their current
    ''' value.
    ''' </summary>
    Public Sub Process(source As TSource, destination As TDestination) Implements IMappingAction(Of TSource, TDestination).Process

        IterateProperties(source, Sub(info, value)
                                      If IsPrimitiveOrString(info) Then
                                          ' An attribute value that is not a String becomes
                                          ' Nothing through TryCast.
                                          info.SetValue(destination, ConvertStringToPrimitiveValue(TryCast(value, String), info), Nothing)
                                      Else
                                          info.SetValue(destination, ConvertStringToObjectValue(TryCast(value, String), info), Nothing)
                                      End If
                                  End Sub)
    End Sub

    Private Sub IterateProperties(source As TSource, action As Action(Of PropertyInfo, Object))
        Dim keys = TypeMap.GetUnmappedPropertyNames()
        Dim info As PropertyInfo = Nothing
        For Each key As String In keys
            info = TypeMap.DestinationType.GetProperty(key)
            If ExistsAndIsWriteable(info) AndAlso source.Attributes.Keys.Contains(key) Then
                action.Invoke(info, source.Attributes(key))
            End If
        Next
    End Sub

    Private Sub IgnoreProperty(info As PropertyInfo)
        Dim propertyMap = TypeMap.FindOrCreatePropertyMapFor(New AutoMapper.Impl.PropertyAccessor(info))
        If Not propertyMap Is Nothing Then
            propertyMap.Ignore()
        End If
    End Sub

End Class

''' <summary>
''' Extension to AutoMapper to pass through any source model properties not already
''' mapped into the IHasAttributes.Attributes collection on the destination model.
''' Intended to be paired with MapFromAttributes
''' </summary>
''' <typeparam name="TDestination">destination model (asserted that it is IHasAttributes)</typeparam>
Public Class MapToAttributes(Of TSource, TDestination As Services.Canvas.IHasAttributes)
    Inherits AttributeMapper(Of TSource, TDestination)
    Implements IMappingAction(Of TSource, TDestination)

    Public Sub Process(source As TSource, destination As TDestination) Implements IMappingAction(Of TSource, TDestination).Process

        IterateProperties(source, Sub(info, value)
                                      If IsPrimitiveOrString(info) Then
                                          destination.Attributes(info.Name) = ConvertPrimitiveValueToString(value)
                                      Else
                                          destination.Attributes(info.Name) = ConvertObjectValueToString(value)
                                      End If
                                  End Sub)
    End Sub

    Private Sub IterateProperties(source As TSource, action As Action(Of PropertyInfo, Object))
        Dim propertyMaps = TypeMap.GetPropertyMaps
        For Each info As PropertyInfo In TypeMap.SourceType.GetProperties()
            ' A source property goes into the attributes only when no property map covers it,
            ' it is writable, and it carries the MapsToAttribute marker.
            If Not IsPropertyMapped(propertyMaps, info) AndAlso ExistsAndIsWriteable(info) AndAlso PropertyMapsToAttribute(info) Then
                action.Invoke(info, info.GetValue(source, Nothing))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts as mapped only if a destination property of the same name also has the same type.
    ''' A same-named property of another type still goes into the attributes. The loop stops at
    ''' the first match.
    ''' </summary>
    Private Function IsPropertyMapped(maps As IEnumerable(Of PropertyMap), info As PropertyInfo) As Boolean
        Dim isMapped As Boolean = False
        For Each map As PropertyMap In maps
            isMapped = map.DestinationProperty.Name = info.Name AndAlso _
                map.DestinationPropertyType.Equals(info.PropertyType)
            If isMapped Then Exit For
        Next
        Return isMapped
    End Function

End Class

''' <summary>
''' Adds a property to the Attributes collection (IHasAttributes) whose name matches
''' the property name of the source model whose value is to be copied.
''' These attributes promise the properties will be re-hydrated later when De-Serializing
''' using MapFromAttributes class.
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Property)>
Public Class MapsToAttributeAttribute
    Inherits Attribute
    'No Code Necessary - It's just a marker
End Class
