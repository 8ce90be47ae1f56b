Imports Sydatra.Server.Services
Imports LorroZa.Services.Queries
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Extensions.Cache
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Reports
Imports Sydatra.Services
Imports Sydatra.Data.Entities

Namespace Services.Queries

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The <see cref="IQueryService"/> for querying LorroZa data.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend NotInheritable Class QueryService
        Inherits ServiceHost(Of IQueryService, QueryService)
        Implements IQueryService

        ''' <summary>
        ''' Runs once when the service starts. Every palette-based operation reaches
        ''' AnchorConverter.Convert through LoadPalette, so this must stay ahead of them.
        ''' </summary>
        Protected Overrides Sub InitService()
            'Register the converter the Lambdas used in our queries
            AnchorConverter.Register()
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Clears all caches.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse"/> prior to completion.
        ''' </returns>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <ServiceOperation()>
        Friend Function ClearCache() As ServiceResponse Implements IQueryService.ClearCache
            ' Only these four caches are cleared; an exception from any Clear stops the remaining
            ' ones and no OK is returned.
            TableCache.Instance.Clear()
            PaletteCache.Instance.Clear()
            ReportReferenceCache.Instance.Clear()
            ScriptReferenceCache.Instance.Clear()

            Return ServiceResponse.OK
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Finds Anchor Paths.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of FindAnchorPathsDTO)"/> containing a list of <see cref="AnchorPathDTO"/>s.
        ''' </returns>
        ''' <param name="req">a <see cref="FindAnchorPathsRequest"/>.</param>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function FindAnchorPaths(req As FindAnchorPathsRequest) As ServiceResponse(Of FindAnchorPathsDTO) Implements IQueryService.FindAnchorPaths
            ' No palette is loaded here, so the template checks in LoadPalette do not apply to
            ' anchor path searches.
            Dim r = AnchorPathFinder.Find(req)

            Return New ServiceResponse(Of FindAnchorPathsDTO)(r)
        End Function


        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the Palette, and finds the Columns on the Palette based on the criteria provided.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of FindColumnsDTO)"/> containing a list of <see cref="ColumnInfoDTO"/>s.
        ''' </returns>
        ''' <param name="req">a <see cref="FindColumnsRequest"/>.</param>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function FindColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO) Implements IQueryService.FindColumns
            Dim palette = LoadPalette(req)

            ' Differs from FindFilterableColumns only in this flag.
            Dim r = ColumnFinder.Find(req, palette, False)

            Return New ServiceResponse(Of FindColumnsDTO)(r)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the Palette, and finds the filterable Columns on the Palette.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of FindColumnsDTO)"/> containing a list of <see cref="ColumnInfoDTO"/>s.
        ''' </returns>
        ''' <param name="req">a <see cref="FindColumnsRequest"/>.</param>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function FindFilterableColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO) Implements IQueryService.FindFilterableColumns
            Dim palette = LoadPalette(req)

            ' True is the only difference from FindColumns.
            Dim r = ColumnFinder.Find(req, palette, True)

            Return New ServiceResponse(Of FindColumnsDTO)(r)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a Column and returns it information.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of ColumnInfoDTO)"/> containing a <see cref="ColumnInfoDTO"/>.
        ''' </returns>
        ''' <param name="req">a <see cref="ColumnInfoRequest"/>.</param>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function GetColumnInfo(req As ColumnInfoRequest) As ServiceResponse(Of ColumnInfoDTO) Implements IQueryService.GetColumnInfo
            Dim c = LoadColumn(req)

            Dim r = Create(Of ColumnInfoDTO)(c)
            ' Uses ColumnType, while GetFilterInfo reports FilterType, so the two responses for
            ' the same column can name different types.
            r.DataType = c.ColumnType.FullName
            r.ScalarFunctions = GetScalarFunctions(c.ColumnType)
            ' A scalar function can change the value's type, so when any exist every aggregate is
            ' returned unfiltered and the client can match SupportedTypes against the chosen
            ' function's ReturnType. With no scalar functions, only aggregates for the column's
            ' own type are offered.
            If (r.ScalarFunctions.Count > 0) Then
                r.AggregateFunctions = GetAggregateFunctions()
            Else
                r.AggregateFunctions = GetAggregateFunctions(c.ColumnType)
            End If

            Return New ServiceResponse(Of ColumnInfoDTO)(r)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a Column and returns the information need to support creating and updating a Filter.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of FilterInfoDTO)"/> containing a <see cref="FilterInfoDTO"/>.
        ''' </returns>
        ''' <param name="req">a <see cref="FilterInfoRequest"/>.</param>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function GetFilterInfo(req As FilterInfoRequest) As ServiceResponse(Of FilterInfoDTO) Implements IQueryService.GetFilterInfo
            ' The column is loaded through the palette first, so a bad template or column id fails
            ' before any filter information is built.
            Dim c = LoadColumn(req)

            Dim r = Create(Of FilterInfoDTO)(c)

            'We need to handle filter types a little differently
            Dim type = c.FilterType
            'Start with all the operators
            Dim ops = c.Operators

            'Check for a function
            If (Not String.IsNullOrWhiteSpace(req.ScalarFunctionId)) Then
                ' A ScalarFunctionId takes precedence: when it is set, AutoValueId is ignored, and
                ' no auto values or column list values are returned.
                Dim func = GetFunction(c, req.ScalarFunctionId)
                ' A function with no ReturnType keeps the column's FilterType, so DataType below
                ' stays unchanged.
                If func.ReturnType IsNot Nothing Then
                    type = func.ReturnType
                End If
                ' A function without its own operators leaves the column's operators in place, and
                ' its list items are only used when it also has operators.
                If (func.HasOperators) Then
                    ' Value is only read after HasOperators is checked.
                    ops = func.Operators.Value
                    If func.HasListOps Then
                        r.IsList = True
                        r.ListItems.AddRange(From item In func.ListItems _
                                             Select New FilterInfoDTO.ListItem With {.Name = item.Name, _
                                                                                     .Value = item.Value})
                    End If
                End If
            Else
                'Check for a AutoValue
                If (Not String.IsNullOrWhiteSpace(req.AutoValueId)) Then
                    ' Throws if the auto value is not allowed on this column or cannot be loaded,
                    ' so an unknown id fails the request instead of being ignored.
                    Dim av = GetAutoValue(c, req.AutoValueId)
                    If av.HasOperators Then
                        ops = av.Operators.Value
                    End If
                End If

                ' Every auto value on the column is listed whether or not AutoValueId was
                ' supplied; AutoValueId only narrows the operators.
                r.AutoValues.AddRange(From item In c.GetAutoValues() _
                                      Select New AutoValueDTO With {.Id = item.Id,
                                                                    .Name = item.Name})


                ' List values come from the column only in the non-function branch; in the
                ' function branch they come from the function.
                If c.HasListOps Then
                    r.IsList = True
                    'If a Column does not have Operators, we need to pick up the list from the Column.
                    r.ListItems.AddRange(From item In c.GetListValues() _
                                         Select New FilterInfoDTO.ListItem With {.Name = item.Name,
                                                                                 .Value = item.Value})

                End If

            End If

            ' Set after both branches, so it reflects a function's return type when one was
            ' chosen.
            r.DataType = type.FullName
            'Add operators
            For Each op As OperatorInfo In OperatorInfo.GetOperators(ops)
                r.Operators.Add(Convert(op))
            Next

            If c.IsFilterFunctionAllowed Then
                ' Functions are listed for the column's FilterType even when a scalar function was
                ' selected, so DataType above can name the function's return type while this list
                ' still targets the column type. GetFunction already throws when filter functions
                ' are not allowed, so the function branch never reaches here with this flag false.
                r.ScalarFunctions.AddRange(GetScalarFunctions(c.FilterType))
            End If

            Return New ServiceResponse(Of FilterInfoDTO)(r)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the maximum ancestor for an <see cref="AnchorPath"/>.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of Integer)"/> containing the maximum ancestor depth.
        ''' </returns>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function GetMaxAncestorDepth() As ServiceResponse(Of Integer) Implements IQueryService.GetMaxAncestorDepth
            ' The same value for every caller; no request data affects it.
            Dim maxDepth = AnchorPath.MaxDepth

            Return New ServiceResponse(Of Integer)(maxDepth)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the querying templates (what you can create).
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of TemplatesDTO)"/> containing a <see cref="TemplatesDTO"/> (list of <see cref="TemplateDTO"/>).
        ''' </returns>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function GetTemplates() As ServiceResponse(Of TemplatesDTO) Implements IQueryService.GetTemplates
            Dim dto As New TemplatesDTO

            ' Only creatable templates are listed, which matches the IsCreatable check LoadPalette
            ' makes on every later request.
            For Each t As QueryTemplate In QueryTemplate.ListCreatable()
                ' IsFileBased is exposed to clients as IsDocumentBased.
                Dim td As New TemplateDTO With {.Id = t.Id,
                                                .Name = t.Name,
                                                .IsDocumentBased = t.IsFileBased}

                dto.Add(td)
            Next

            Return New ServiceResponse(Of TemplatesDTO)(dto)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the Entity Template ID.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="ServiceResponse(Of Integer)"/> containing the Entity Template ID.
        ''' </returns>
        '''   
        ''' <session authorize="true" contextType="true"/>
        ''' -----------------------------------------------------------------------------
        <SessionOperation()>
        Friend Function GetEntityTemplateID() As ServiceResponse(Of Integer) Implements IQueryService.GetEntityTemplateID
            Dim templateId = QueryTemplate.GetEntityTemplateID()

            Return New ServiceResponse(Of Integer)(templateId)
        End Function

#Region " Private Methods "

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <param name="src">an <see cref="OperatorInfo"/>.</param>
        ''' <returns>
        ''' A <see cref="OperatorDTO"/>.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Private Shared Function Convert(src As OperatorInfo) As OperatorDTO

            ' The operator Id is sent to clients as an integer.
            Return New OperatorDTO With {.Id = CInt(src.Id),
                                         .Name = src.Name,
                                         .IsListOperator = src.IsListOperator,
                                         .IsNullOperator = src.IsNullOperator}
        End Function


        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a new dto.
        ''' </summary>
        ''' <typeparam name="T">a <see cref="ColumnDTO"/> type.</typeparam>
        ''' <param name="src">a <see cref="QueryColumn"/>.</param>
        ''' <returns>
        ''' A <typeparamref name="T"/>.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Private Shared Function Create(Of T As {ColumnDTO, New})(src As QueryColumn) As T
            ' Fills only the fields shared by every ColumnDTO; callers set DataType, functions and
            ' operators themselves.
            Dim r As New T

            r.Id = src.Id
            r.Name = src.Name
            r.UsedBy = src.GetSourceNames
            r.FoundIn = src.GetSourcePath
            r.Sources = New ColumnDTO.SourcesDTO(src.GetSourcePaths())

            Return r
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the Scalar Functions.
        ''' </summary>
        ''' <param name="dataType">a <see cref="Type"/>.</param>
        ''' <returns>
        ''' A <see cref="List(Of FunctionDTO)"/>.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetScalarFunctions(dataType As Type) As List(Of FunctionDTO)
            Dim r As New List(Of FunctionDTO)

            For Each func As QueryFunction In QueryFunction.GetFunctions(QueryFunctionType.Scalar, _
                                                                         dataType)
                Dim f As New FunctionDTO With {.Id = func.Id,
                                               .Name = func.Name,
                                               .Description = func.Description}

                'For scalar functions, the return type supports the multiple types
                ' for selecting the Function.
                If func.ReturnType IsNot Nothing Then
                    ' A scalar function with no ReturnType is reported with the type it was
                    ' requested for, so ReturnType is always filled in.
                    f.ReturnType = func.ReturnType.FullName
                Else
                    f.ReturnType = dataType.FullName
                End If

                r.Add(f)
            Next

            Return r
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the Aggregate Function.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="List(Of FunctionDTO)"/>.
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetAggregateFunctions(Optional target As Type = Nothing) As List(Of FunctionDTO)
            Dim funcs As IEnumerable(Of QueryFunction)

            If (target Is Nothing) Then
                ' With no target, all aggregate functions are returned whatever type they apply
                ' to.
                funcs = QueryFunction.GetFunctions(QueryFunctionType.Aggregate)
            Else
                funcs = QueryFunction.GetFunctions(QueryFunctionType.Aggregate, target)
            End If

            Dim r As New List(Of FunctionDTO)

            For Each func As QueryFunction In funcs
                Dim f As New FunctionDTO With {.Id = func.Id,
                                               .Name = func.Name,
                                               .Description = func.Description}
                'Aggregate functions just have 1 return type that needs to be
                ' defined so Columns that have the Function applied that are
                ' producing Aggregated values return the right data type.
                f.SupportedTypes = New FunctionDTO.SupportedTypesDTO(func.TargetTypes.Select(Function(type) type.FullName))

                ' Unlike scalar functions, there is no fallback to a target type here; ReturnType
                ' stays unset when the function defines none.
                With f
                    If func.ReturnType IsNot Nothing Then _
                        .ReturnType = func.ReturnType.FullName
                End With

                r.Add(f)
            Next

            Return r
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a function.
        ''' </summary>
        ''' <param name="src">a <see cref="QueryColumn"/>.</param>
        ''' <param name="functionID">a FunctionID.</param>
        ''' <returns>
        ''' A <see cref="QueryFunction"/>.
        ''' </returns>
        ''' <exception cref="ServiceException">If a <see cref="QueryColumn"/> can not have scalar functions applied,
        ''' or if the function can not be loaded.</exception>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetFunction(src As QueryColumn, functionID As String) As QueryFunction
            ' Checked before the lookup, so an unsupported column gives QueryFunctionNotSupported
            ' rather than QueryFunctionNotFound.
            If (Not src.IsFilterFunctionAllowed) Then _
                Throw New ServiceException(SvcErr.QueryFunctionNotSupported, _
                                           My.Resources.QUERY_FUNCTION_NOT_SUPPORTED, _
                                           src.Name)

            ' The lookup is limited to scalar functions for the column's FilterType; an id that
            ' exists only for another type gives QueryFunctionNotFound.
            Dim func = QueryFunction.GetFunction(functionID, QueryFunctionType.Scalar, _
                                                 src.FilterType, False)
            If (func Is Nothing) Then _
                Throw New ServiceException(SvcErr.QueryFunctionNotFound, _
                                           My.Resources.QUERY_FUNCTION_NOT_FOUND, _
                                           functionID)

            Return func
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads an Auto Value.
        ''' </summary>
        ''' <param name="autoValueID">an AutoValueID.</param>
        ''' <returns>
        ''' A <see cref="AutoValueInfo"/>.
        ''' </returns>
        ''' <exception cref="ServiceException">If the AutoValue can not be loaded, or is not allowed 
        ''' on the <paramref name="src">Column</paramref>.</exception>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetAutoValue(src As QueryColumn, autoValueID As String) As AutoValueInfo
            ' Permission on the column is checked before the auto value is loaded, so an id the
            ' column does not allow gives QueryAutoValueNotSupported even if it exists.
            If (Not src.HasAutoValue(autoValueID)) Then _
                Throw New ServiceException(SvcErr.QueryAutoValueNotSupported, _
                                           My.Resources.QUERY_AUTO_VALUE_NOT_SUPPORTED, _
                                           autoValueID, _
                                           src.Name)

            Dim autoValue = AutoValueInfo.GetAutoValue(autoValueID, False)
            If (autoValue Is Nothing) Then _
                Throw New ServiceException(SvcErr.QueryAutoValueNotFound, _
                                           My.Resources.QUERY_AUTO_VALUE_NOT_FOUND, _
                                           autoValueID)

            Return autoValue
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a <see cref="QueryColumn"/>.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="QueryColumn"/>.
        ''' </returns>
        ''' <exception cref="ServiceException">If <paramref name="req">Column</paramref> can not be found.</exception>
        ''' -----------------------------------------------------------------------------
        Private Shared Function LoadColumn(req As ColumnRequest) As QueryColumn
            ' Goes through LoadPalette, so the template checks apply to every column lookup; a
            ' missing column is reported with its ID as a tag.
            Dim c = LoadPalette(req).Column(req.ColumnId)

            If (c Is Nothing) Then _
                Throw New ServiceException(SvcErr.QueryColumnNotFound, _
                                           My.Resources.QUERY_COLUMN_NOT_FOUND).AddTag("ID", req.ColumnId)

            Return c
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Project	 : LorroZa.Server
        ''' Class	 : QueryService
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a Palette.
        ''' </summary>
        ''' <param name="req">a <see cref="PaletteRequest"/>.</param>
        ''' <returns>
        ''' A <see cref="QueryPalette"/>.
        ''' </returns>
        ''' <exception cref="ServiceException">If a Palette can not be loaded.</exception>
        ''' -----------------------------------------------------------------------------
        Private Shared Function LoadPalette(req As PaletteRequest) As QueryPalette
            Dim template = QueryTemplate.Load(req.TemplateId)

            ' A template that exists but is not creatable gets the same QueryTemplateNotFound
            ' error as a missing one. Together with ListCreatable in GetTemplates, this keeps
            ' palette requests limited to listed templates.
            If (template Is Nothing OrElse
                Not template.IsCreatable) Then _
                Throw New ServiceException(SvcErr.QueryTemplateNotFound, _
                                           My.Resources.QUERY_TEMPLATE_NOT_FOUND).AddTag("ID", req.TemplateId)

            ' The palette is loaded from both the template file and the converted anchor, so the
            ' same template with different anchors gives different palettes.
            Dim anchor = AnchorConverter.Convert(req.Anchor)

            Return QueryPalette.Load(template.FileName, anchor)
        End Function

#End Region

    End Class

End Namespace
