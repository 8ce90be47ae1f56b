''' <summary>
''' Base arbiter that supports DTO's and UIO's
''' </summary>
''' <typeparam name="DTO"></typeparam>
''' <typeparam name="UIO"></typeparam>
Public MustInherit Class Arbiter(Of DTO As New, UIO As New)
    Inherits Arbiter

    Private _mappedDTO As DTO

    Public Property ID As Integer?

    Public Shadows Property InnerTarget() As UIO
        Get
            Return DirectCast(MyBase.InnerTarget, UIO)
        End Get
        Set(value As UIO)
            MyBase.InnerTarget = value
        End Set
    End Property

    Public Overrides Sub Load()
        MyBase.Load()
        Dim loadedDto As DTO = Nothing
        ' A fresh UIO every load, so nothing from a previous target survives.
        Dim targetUio As New UIO

        ' New records get a generated DTO. Existing ones need OnLoad overridden, or this throws.
        If IsCreateRequired() Then
            loadedDto = OnGenerate()
        Else
            loadedDto = OnLoad()
        End If

        MapToUio(loadedDto, targetUio)

        InnerTarget = targetUio
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()
        Dim mappedDto As New DTO
        Dim sourceUio As UIO = InnerTarget

        MapToDto(sourceUio, mappedDto)

        ' Kept for Commit. OnSave runs after this is set.
        _mappedDTO = mappedDto

        OnSave()
    End Sub

    Public Overrides Sub Commit()
        MyBase.Commit()
        'create when required
        If _mappedDTO IsNot Nothing Then
            If IsCreateRequired() Then
                ' Goes through Create so the base Create step also runs.
                Create()
            Else
                OnCommit(_mappedDTO)
            End If
        End If
    End Sub

    Public Overrides Sub Create()
        MyBase.Create()
        If _mappedDTO IsNot Nothing Then
            OnCreate(_mappedDTO)
        End If
    End Sub

    Public Overrides Sub Complete()
        MyBase.Complete()

        OnComplete()
    End Sub

    Protected Sub New()
        ID = Nothing
    End Sub

    Public Overrides Function IsCreateRequired() As Boolean
        Return Not ID.HasValue
    End Function

    ''' <summary>
    ''' This method is used to map the uio data to the dto data
    ''' </summary>
    ''' <param name="uio"></param>
    ''' <param name="dto"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub MapToDto(uio As UIO, dto As DTO)
        ' Uses the static AutoMapper mapper, so a UIO-to-DTO map must be configured or this
        ' throws.
        AutoMapper.Mapper.Map(uio, dto)
    End Sub

    ''' <summary>
    ''' This method is used to map the dto data to the uio data
    ''' </summary>
    ''' <param name="dto"></param>
    ''' <param name="uio"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub MapToUio(dto As DTO, uio As UIO)
        ' Also needs a DTO-to-UIO map configured.
        AutoMapper.Mapper.Map(dto, uio)
    End Sub

    ''' <summary>
    ''' This method is used to load the dto data from the data source
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function OnLoad() As DTO
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' This method is used to generate the dto data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function OnGenerate() As DTO
        ' A plain new DTO; override to seed defaults for new records.
        Return New DTO()
    End Function

    ''' <summary>
    ''' This method is used to perform any save functionality using the uio data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnSave()
    End Sub

    ''' <summary>
    ''' This method is used to perform any commit functionality using the dto data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnCommit(dto As DTO)
        ' Arbiters that commit existing records must override this.
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' This method is used to perform any creation occurs when necessary
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnCreate(dto As DTO)
        ' Arbiters that create records must override this.
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' This method is used to perform any completion functionality
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnComplete()
    End Sub
End Class
