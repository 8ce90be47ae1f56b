' Carries one setting across the service boundary as a data contract named Setting, so the name on
' the wire differs from the class name. Every property is a plain read-write wrapper over its
' private field and carries a DataMember attribute, so all nine are serialized and none checks or
' converts its value. The value always travels as text in StringValue, with DataType describing
' how to read it; LoadSetting in the setting client returns this type.
Namespace Settings
    
    ''' <summary>
    ''' Represents a setting.
    ''' </summary>
    
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Setting")>
    Public NotInheritable Class SettingDTO

        ''' <summary>
        ''' The fields are written out by hand; the serialized member names come from the
        ''' properties, not from these fields.
        ''' </summary>
        Private _Id As String
        Private _Category As String
        Private _Name As String
        Private _Description As String
        Private _DataType As SettingDataType
        Private _StringValue As String
        Private _IsCached As Boolean
        Private _IsRestricted As Boolean
        Private _UiSettings As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Id() As String
            Get
                Return _Id
            End Get
            Set
                _Id = Value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Category() As String
            Get
                Return _Category
            End Get
            Set
                _Category = Value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set
                _Name = Value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set
                _Description = Value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DataType() As SettingDataType
            Get
                Return _DataType
            End Get
            Set
                _DataType = Value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds the value as text whatever DataType says; a reader must parse it according to
        ''' DataType, and nothing here checks that the two agree.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property StringValue() As String
            Get
                Return _StringValue
            End Get
            Set
                _StringValue = Value
            End Set
        End Property
        
        ''' <summary>
        ''' Only carried, not acted on here; any caching or restriction depends on the code that
        ''' reads these flags.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property IsCached() As Boolean
            Get
                Return _IsCached
            End Get
            Set
                _IsCached = Value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property IsRestricted() As Boolean
            Get
                Return _IsRestricted
            End Get
            Set
                _IsRestricted = Value
            End Set
        End Property
               
        ''' <summary>
        ''' Free-form string; no format is enforced here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property UiSettings() As String
            Get
                Return _UiSettings
            End Get
            Set
                _UiSettings = Value
            End Set
        End Property

    End Class

End Namespace
