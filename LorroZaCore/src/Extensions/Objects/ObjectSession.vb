' Copies values between plain objects and extension rows. Properties marked with ColumnAttribute
' are matched to ExtensionColumns through an ExtensionCache. Values are read or written through
' the data-access object that ExtensionSession returns for an entity Id and row Id. Load fills an
' object's marked properties, Save hands their values to that object, and Flush calls the
' session's Flush. Only Boolean, Date, Decimal, Integer and Long, their nullable forms, String and
' List(Of Integer) are handled; any other property type throws ObjectException.
#Region " Imports "

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection

#End Region

Namespace Extensions.Objects
Public NotInheritable Class ObjectSession

#Region " Fields "

    ''' <summary>
    ''' There is one cache and one session per ObjectSession, shared by every Load, Save and Flush
    ''' on it.
    ''' </summary>
    Private ReadOnly Cache As ExtensionCache = New ExtensionCache()
    Private ReadOnly Session As ExtensionSession = New ExtensionSession()

#End Region

    Public Sub Flush()
        Me.Session.Flush()
    End Sub

    ''' <summary>
    ''' Creates T through its parameterless constructor and then fills it. rowID defaults to 0.
    ''' </summary>
    Public Function Load(Of T As {Class, New})(ByVal entID As Integer, Optional ByVal rowID As Integer = 0) As T
        Dim obj = Activator.CreateInstance(Of T)()
        Me.Load(obj, entID, rowID)
        Return obj
    End Function

    Public Sub Load(ByVal obj As Object, ByVal entID As Integer, Optional ByVal rowID As Integer = 0)
        Dim dal = Me.Session.GetDAL(entID, rowID)

        ' Each marked property is handled in turn. If one throws, for an unknown column or an
        ' unsupported type, the properties before it are already set.
        For Each prop In Me.GetProperties(obj)
            Dim col = Me.GetColumn(prop)
            Dim val = dal.GetObject(col, False)
            Me.SetPropertyValue(prop, obj, val)
        Next
    End Sub

    Public Sub Save(ByVal obj As Object, ByVal entID As Integer, Optional ByVal rowID As Integer = 0)
        Dim dal = Me.Session.GetDAL(entID, rowID)

        ' If one property throws, the values before it have already been passed to the data-access
        ' object.
        For Each prop In Me.GetProperties(obj)
            Dim col = Me.GetColumn(prop)
            Dim val = Me.GetPropertyValue(prop, obj)
            dal.SetObject(col, val)
        Next
    End Sub

    ''' <summary>
    ''' The attribute is also searched on inherited declarations. An ID pair that the cache cannot
    ''' resolve throws ObjectException naming the property and both IDs.
    ''' </summary>
    Private Function GetColumn(ByVal prop As PropertyInfo) As ExtensionColumn
        Dim [attr] = prop.GetCustomAttribute(Of ColumnAttribute)(True)
        Dim col = Me.Cache.GetExtensionColumn([attr].ExtID, [attr].ColID)
        If col Is Nothing Then Throw New ObjectException("{0}: {1}:{2} not found.", prop.Name, [attr].ExtID, [attr].ColID)
        Return col
    End Function

    ''' <summary>
    ''' Public and non-public instance properties are both included. Indexed properties are skipped
    ''' because they cannot be read without arguments.
    ''' </summary>
    Private Function GetProperties(ByVal obj As Object) As IEnumerable(Of PropertyInfo)
        Dim bindigFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim props As PropertyInfo() = obj.GetType().GetProperties(bindigFlags)
        Return props.Where(Function(ByVal p As PropertyInfo) p.IsDefined(GetType(ColumnAttribute)) AndAlso (Not (p.GetIndexParameters().Any())))
    End Function

    Private Function GetPropertyValue(ByVal prop As PropertyInfo, ByVal obj As Object) As Object
        Dim val = prop.GetValue(obj)
        Dim typ = prop.PropertyType

        If (typ Is GetType(Boolean)) OrElse
           (typ Is GetType(Date)) OrElse
           (typ Is GetType(Decimal)) OrElse
           (typ Is GetType(Integer)) OrElse
           (typ Is GetType(Long)) OrElse
           (typ Is GetType(String)) Then Return val
        ' These branches return the value as it was read, because an empty nullable already boxes
        ' to Nothing.
        If (typ Is GetType(Boolean?)) Then Return If((CType(val, Boolean?)), Nothing)
        If (typ Is GetType(Date?)) Then Return If((CType(val, Date?)), Nothing)
        If (typ Is GetType(Decimal?)) Then Return If((CType(val, Decimal?)), Nothing)
        If (typ Is GetType(Integer?)) Then Return If((CType(val, Integer?)), Nothing)
        If (typ Is GetType(Long?)) Then Return If((CType(val, Long?)), Nothing)
        ' A list that is Nothing is passed on as an empty list, so this type never reaches the
        ' data-access object as Nothing.
        If (typ Is GetType(List(Of Integer))) Then
            Dim intLst = CType(val, List(Of Integer))
            Return If(intLst, New List(Of Integer)())
        End If

        Throw New ObjectException("{0}: {1} not supported.", prop.Name, prop.PropertyType.Name)
    End Function

    Private Sub SetPropertyValue(ByVal prop As PropertyInfo, ByVal obj As Object, ByVal val As Object)
        Dim typ = prop.PropertyType

        ' For a non-nullable property, Nothing from the data-access object leaves the current
        ' value in place: an Integer property holding 5 keeps 5 rather than becoming 0.
        If (typ Is GetType(Boolean)) Then
            If (val IsNot Nothing) Then prop.SetValue(obj, CType(val, Boolean))
            Return
        End If
        ' A nullable property is set to Nothing when the data-access object returns Nothing, which
        ' clears any earlier value.
        If (typ Is GetType(Boolean?)) Then
            Dim blnNullable As Boolean? = Nothing
            If (val IsNot Nothing) Then blnNullable = CType(val, Boolean)
            prop.SetValue(obj, blnNullable)
            Return
        End If

        If (typ Is GetType(Date)) Then
            If (val IsNot Nothing) Then prop.SetValue(obj, CType(val, Date))
            Return
        End If
        If (typ Is GetType(Date?)) Then
            Dim dteNullable As Date? = Nothing
            If (val IsNot Nothing) Then dteNullable = CType(val, Date)
            prop.SetValue(obj, dteNullable)
            Return
        End If

        If (typ Is GetType(Decimal)) Then
            If (val IsNot Nothing) Then prop.SetValue(obj, CType(val, Decimal))
            Return
        End If
        If (typ Is GetType(Decimal?)) Then
            Dim decNullable As Decimal? = Nothing
            If (val IsNot Nothing) Then decNullable = CType(val, Decimal)
            prop.SetValue(obj, decNullable)
            Return
        End If

        If (typ Is GetType(Integer)) Then
            If (val IsNot Nothing) Then prop.SetValue(obj, CType(val, Integer))
            Return
        End If
        If (typ Is GetType(Integer?)) Then
            Dim intNullable As Integer? = Nothing
            If (val IsNot Nothing) Then intNullable = CType(val, Integer)
            prop.SetValue(obj, intNullable)
            Return
        End If

        If (typ Is GetType(Long)) Then
            If (val IsNot Nothing) Then prop.SetValue(obj, CType(val, Long))
            Return
        End If
        If (typ Is GetType(Long?)) Then
            Dim lngNullable As Long? = Nothing
            If (val IsNot Nothing) Then lngNullable = CType(val, Long)
            prop.SetValue(obj, lngNullable)
            Return
        End If

        ' Strings are assigned even when the value is Nothing.
        If (typ Is GetType(String)) Then
            prop.SetValue(obj, CType(val, String))
            Return
        End If

        If (typ Is GetType(List(Of Integer))) Then
            ' The property gets a new list holding the same numbers, not the list object that was
            ' read.
            Dim lst As List(Of Integer) = New List(Of Integer)(CType(val, List(Of Integer)))
            prop.SetValue(obj, lst)
            Return
        End If

        Throw New ObjectException("{0}: {1} not supported.", prop.Name, prop.PropertyType.Name)
    End Sub
End Class
End Namespace
