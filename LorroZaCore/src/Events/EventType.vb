#Region " Imports "

Imports Sydatra.Core.Internals

#End Region

Namespace Events

    ''' <summary>
    ''' Reference data that is only loaded by CustomId. Delete and Persist always throw.
    ''' </summary>
    Public Class EventType
        Inherits PersistableBase(Of EventType, Integer)

#Region " Properties "

        ''' <summary>
        ''' Custom ids of built-in event types, passed to EventCollection.Add.
        ''' </summary>
        Public Const AssignProcess As String = "sys.assign.process"
        ''' <summary>
        ''' Each built-in id has the "sys." prefix followed by a dotted action name.
        ''' </summary>
        Public Const CreateEntity As String = "sys.create.entity"
        Public Const ExecuteDecision As String = "sys.execute.decision"

        Private _customId As String
        Private _name As String

        ''' <summary>
        ''' The protected setter means only this type and its subclasses can assign the id; other
        ''' callers can only read it.
        ''' </summary>
        Public Overridable Property CustomId As String
            Get
                Return _customId
            End Get
            Protected Set(value As String)
                _customId = value
            End Set
        End Property

        Public Overridable Property Name As String
            Get
                Return _name
            End Get
            Protected Set(value As String)
                _name = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' No public constructor exists, so code outside derived types gets instances through Load
        ''' instead of New.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Code that calls Delete or Persist through a PersistableBase reference gets a
        ''' NotSupportedException when the instance is an EventType.
        ''' </summary>
        Public Overrides Sub Delete()
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Persist()
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Friend scope limits callers to this assembly, and customId is passed unchanged to
        ''' CustomX.Load, typically as one of the constants above.
        ''' </summary>
        Friend Shared Function Load(customId As String) As EventType
            Return CustomX.Load(Of EventType)(customId)
        End Function

#End Region

    End Class

End Namespace
