' Stand-in for PostSharp's weaver, which can't run here: applies each OnMethodBoundaryAspect declared on a method
' by rewriting the method's body in place (Mono.Cecil), as PostSharp does:
'   aspect (one per method, made on first call from the attribute's constructor arguments and properties as
'   written, then RuntimeInitialize); args = New MethodExecutionArgs(instance, arguments) with Method set;
'   OnEntry; Try: body; ReturnValue = result; OnSuccess
'   Catch ex: Exception = ex; OnException; FlowBehavior Return/Continue answer ReturnValue, ThrowException throws
'   args.Exception, else the exception is rethrown
'   Finally: OnExit; the method returns args.ReturnValue.
' Methods of generic types are not woven (nothing in the program declares aspects there).
Imports Mono.Cecil.Rocks

Public NotInheritable Class Weaver

    Private Const AspectBase As String = "PostSharp.Aspects.OnMethodBoundaryAspect"
    ' Fields holding the aspect instances start with this; an assembly holding one is already woven.
    Private Const FieldPrefix As String = "<Aspect>"

    Private ReadOnly Target As ModuleDefinition
    Private Boundary As TypeDefinition
    Private ArgsType, ExceptionType As TypeReference
    Private ArgsCtor, SetMethod, GetReturnValue, SetReturnValue, SetException, GetException, GetFlow As MethodReference
    Private OnEntry, OnSuccess, OnException, OnExit, RuntimeInitialize As MethodReference
    Private CreateArguments, GetMethodFromHandle, GetTypeFromHandle As MethodReference
    Private EmptyArguments As FieldReference
    Private FlowReturn, FlowContinue, FlowThrow As Integer
    Private Count As Integer

    Private Sub New(target As ModuleDefinition)
        Me.Target = target
    End Sub

    ''' <summary>
    ''' Weaves the assembly at path in place (with its .pdb when there is one); refs are the paths of the
    ''' assemblies it was compiled against. Answers the number of aspects applied.
    ''' </summary>
    Public Shared Function WeaveAssembly(path As String, refs As IEnumerable(Of String)) As Integer
        Dim resolver As New DefaultAssemblyResolver()
        For Each folder In refs.Where(Function(r) r.Trim() <> "").Select(Function(r) IO.Path.GetDirectoryName(IO.Path.GetFullPath(r.Trim()))).Distinct()
            resolver.AddSearchDirectory(folder)
        Next
        resolver.AddSearchDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
        Dim pdb = File.Exists(IO.Path.ChangeExtension(path, ".pdb"))
        Using asm = AssemblyDefinition.ReadAssembly(path, New ReaderParameters With {.ReadWrite = True, .ReadSymbols = pdb, .AssemblyResolver = resolver, .MetadataImporterProvider = New CorlibImporterProvider()})
            Dim w As New Weaver(asm.MainModule)
            If w.Target.GetTypes().Any(Function(t) t.Fields.Any(Function(f) f.Name.StartsWith(FieldPrefix))) Then Return 0
            For Each type In w.Target.GetTypes().ToList()
                For Each method In type.Methods.Where(Function(m) m.HasBody).ToList()
                    ' Only aspects written on the method itself are woven. PostSharp also
                    ' multicasts an aspect placed on a type or an assembly onto that type's or
                    ' assembly's methods, which this stub never does.
                    For Each attr In method.CustomAttributes.Where(AddressOf w.IsAspect).ToList()
                        If type.HasGenericParameters Then
                            Console.Error.WriteLine($"{path}: warning PSW0002: {method.FullName} is in a generic type and is not woven.")
                            Continue For
                        End If
                        ' Several aspects on one method nest in attribute order, each later one
                        ' wrapping the earlier ones, because every Weave puts its prologue before
                        ' the current first instruction and its try around the whole body.
                        ' PostSharp orders them by AspectPriority, which is not read here.
                        w.Weave(method, attr)
                    Next
                Next
            Next
            If w.Count > 0 Then asm.Write(New WriterParameters With {.WriteSymbols = pdb})
            resolver.Dispose()
            Return w.Count
        End Using
    End Function

    Private Function IsAspect(attr As CustomAttribute) As Boolean
        Dim t As TypeReference = attr.AttributeType
        Try
            Do While t IsNot Nothing
                Dim def = t.Resolve()
                If def Is Nothing Then Return False
                If def.FullName = AspectBase Then
                    If Boundary Is Nothing Then ImportPostSharp(def)
                    Return True
                End If
                t = def.BaseType
            Loop
        Catch ex As AssemblyResolutionException
        End Try
        Return False
    End Function

    Private Shared Function FindMethod(type As TypeDefinition, name As String, Optional paramCount As Integer = -1) As MethodDefinition
        Do While type IsNot Nothing
            Dim m = type.Methods.FirstOrDefault(Function(x) x.Name = name AndAlso Not x.HasGenericParameters AndAlso (paramCount < 0 OrElse x.Parameters.Count = paramCount))
            If m IsNot Nothing Then Return m
            type = type.BaseType?.Resolve()
        Loop
        Return Nothing
    End Function

    Private Sub ImportPostSharp(boundary As TypeDefinition)
        Me.Boundary = boundary
        Dim ps = boundary.Module
        Dim argsDef = ps.GetType("PostSharp.Aspects.MethodExecutionArgs")
        Dim argumentsDef = ps.GetType("PostSharp.Aspects.Arguments")
        Dim flowDef = ps.GetType("PostSharp.Aspects.FlowBehavior")
        Dim import = Function(m As MethodDefinition) Target.ImportReference(m)
        ArgsType = Target.ImportReference(argsDef)
        ArgsCtor = import(argsDef.Methods.First(Function(m) m.IsConstructor AndAlso m.Parameters.Count = 2))
        SetMethod = import(FindMethod(argsDef, "set_Method"))
        GetReturnValue = import(FindMethod(argsDef, "get_ReturnValue"))
        SetReturnValue = import(FindMethod(argsDef, "set_ReturnValue"))
        GetException = import(FindMethod(argsDef, "get_Exception"))
        SetException = import(FindMethod(argsDef, "set_Exception"))
        GetFlow = import(FindMethod(argsDef, "get_FlowBehavior"))
        OnEntry = import(FindMethod(boundary, "OnEntry"))
        OnSuccess = import(FindMethod(boundary, "OnSuccess"))
        OnException = import(FindMethod(boundary, "OnException"))
        OnExit = import(FindMethod(boundary, "OnExit"))
        RuntimeInitialize = import(FindMethod(boundary, "RuntimeInitialize", 1))
        CreateArguments = import(FindMethod(argumentsDef, "Create", 1))
        EmptyArguments = Target.ImportReference(argumentsDef.Fields.First(Function(f) f.Name = "Empty"))
        Dim flow = Function(name As String) CInt(flowDef.Fields.First(Function(f) f.Name = name).Constant)
        FlowReturn = flow("Return")
        FlowContinue = flow("Continue")
        FlowThrow = flow("ThrowException")
        ExceptionType = Target.ImportReference(GetType(Exception))
        GetMethodFromHandle = Target.ImportReference(GetType(Reflection.MethodBase).GetMethod("GetMethodFromHandle", {GetType(RuntimeMethodHandle)}))
        GetTypeFromHandle = Target.ImportReference(GetType(Type).GetMethod("GetTypeFromHandle", {GetType(RuntimeTypeHandle)}))
    End Sub

    Private Shared Function NeedsBox(t As TypeReference) As Boolean
        Return t.IsValueType OrElse t.IsPrimitive OrElse t.IsGenericParameter
    End Function

    Private Sub Weave(method As MethodDefinition, attr As CustomAttribute)
        Count += 1
        Dim aspect As New FieldDefinition($"{FieldPrefix}{method.Name}_{Count}", FieldAttributes.Private Or FieldAttributes.Static, Target.ImportReference(attr.AttributeType))
        method.DeclaringType.Fields.Add(aspect)

        Dim body = method.Body
        body.SimplifyMacros()
        body.InitLocals = True
        Dim il = body.GetILProcessor()
        Dim first = body.Instructions(0)
        Dim retType = method.ReturnType
        Dim isVoid = retType.MetadataType = MetadataType.Void
        Dim argsVar As New VariableDefinition(ArgsType)
        Dim exVar As New VariableDefinition(ExceptionType)
        Dim retVar = If(isVoid, Nothing, New VariableDefinition(retType))
        body.Variables.Add(argsVar)
        body.Variables.Add(exVar)
        If retVar IsNot Nothing Then body.Variables.Add(retVar)

        ' The body's returns go on to the success block, with the result in retVar.
        Dim success = Instruction.Create(OpCodes.Ldloc, argsVar)
        For Each h In body.ExceptionHandlers.Where(Function(x) x.HandlerEnd Is Nothing)
            h.HandlerEnd = success
        Next
        For Each ins In body.Instructions.Where(Function(x) x.OpCode = OpCodes.Ret).ToList()
            If isVoid Then
                ins.OpCode = OpCodes.Br
                ins.Operand = success
            Else
                ins.OpCode = OpCodes.Stloc
                ins.Operand = retVar
                il.InsertAfter(ins, Instruction.Create(OpCodes.Br, success))
            End If
        Next

        ' Prologue: the aspect instance (once), the MethodExecutionArgs, OnEntry.
        Dim pro As New List(Of Instruction)
        Dim instanceLoad = If(method.IsStatic, Instruction.Create(OpCodes.Ldnull), Instruction.Create(OpCodes.Ldarg, body.ThisParameter))
        pro.Add(Instruction.Create(OpCodes.Ldsfld, aspect))
        pro.Add(Instruction.Create(OpCodes.Brtrue, instanceLoad))
        ' Here the aspect is built from the attribute at the first call, and CompileTimeValidate
        ' and CompileTimeInitialize are never called. PostSharp runs those while weaving and
        ' stores the initialized aspect in the assembly.
        For Each a In attr.ConstructorArguments
            EmitValue(pro, a.Type, a.Value)
        Next
        pro.Add(Instruction.Create(OpCodes.Newobj, Target.ImportReference(attr.Constructor)))
        Dim aspectDef = attr.AttributeType.Resolve()
        For Each p In attr.Properties
            Dim prop As PropertyDefinition = Nothing
            Dim t = aspectDef
            Do While prop Is Nothing AndAlso t IsNot Nothing
                prop = t.Properties.FirstOrDefault(Function(x) x.Name = p.Name AndAlso x.SetMethod IsNot Nothing)
                t = t.BaseType?.Resolve()
            Loop
            If prop Is Nothing Then Throw New InvalidOperationException($"{attr.AttributeType.FullName} has no settable property {p.Name}.")
            pro.Add(Instruction.Create(OpCodes.Dup))
            EmitValue(pro, p.Argument.Type, p.Argument.Value)
            pro.Add(Instruction.Create(OpCodes.Callvirt, Target.ImportReference(prop.SetMethod)))
        Next
        For Each f In attr.Fields
            Dim fld As FieldDefinition = Nothing
            Dim t = aspectDef
            Do While fld Is Nothing AndAlso t IsNot Nothing
                fld = t.Fields.FirstOrDefault(Function(x) x.Name = f.Name)
                t = t.BaseType?.Resolve()
            Loop
            If fld Is Nothing Then Throw New InvalidOperationException($"{attr.AttributeType.FullName} has no field {f.Name}.")
            pro.Add(Instruction.Create(OpCodes.Dup))
            EmitValue(pro, f.Argument.Type, f.Argument.Value)
            pro.Add(Instruction.Create(OpCodes.Stfld, Target.ImportReference(fld)))
        Next
        pro.Add(Instruction.Create(OpCodes.Dup))
        pro.Add(Instruction.Create(OpCodes.Ldtoken, method))
        pro.Add(Instruction.Create(OpCodes.Call, GetMethodFromHandle))
        pro.Add(Instruction.Create(OpCodes.Callvirt, RuntimeInitialize))
        pro.Add(Instruction.Create(OpCodes.Stsfld, aspect))
        pro.Add(instanceLoad)
        If Not method.IsStatic AndAlso method.DeclaringType.IsValueType Then
            pro.Add(Instruction.Create(OpCodes.Ldobj, method.DeclaringType))
            pro.Add(Instruction.Create(OpCodes.Box, method.DeclaringType))
        End If
        If method.Parameters.Count = 0 Then
            pro.Add(Instruction.Create(OpCodes.Ldsfld, EmptyArguments))
        Else
            pro.Add(Instruction.Create(OpCodes.Ldc_I4, method.Parameters.Count))
            pro.Add(Instruction.Create(OpCodes.Newarr, Target.TypeSystem.Object))
            For Each p In method.Parameters
                Dim pt = p.ParameterType
                pro.Add(Instruction.Create(OpCodes.Dup))
                pro.Add(Instruction.Create(OpCodes.Ldc_I4, p.Index))
                pro.Add(Instruction.Create(OpCodes.Ldarg, p))
                If pt.IsByReference Then
                    pt = CType(pt, ByReferenceType).ElementType
                    pro.Add(Instruction.Create(OpCodes.Ldobj, pt))
                End If
                If NeedsBox(pt) Then pro.Add(Instruction.Create(OpCodes.Box, pt))
                pro.Add(Instruction.Create(OpCodes.Stelem_Ref))
            Next
            pro.Add(Instruction.Create(OpCodes.Call, CreateArguments))
        End If
        pro.Add(Instruction.Create(OpCodes.Newobj, ArgsCtor))
        pro.Add(Instruction.Create(OpCodes.Stloc, argsVar))
        pro.Add(Instruction.Create(OpCodes.Ldloc, argsVar))
        pro.Add(Instruction.Create(OpCodes.Ldtoken, method))
        pro.Add(Instruction.Create(OpCodes.Call, GetMethodFromHandle))
        pro.Add(Instruction.Create(OpCodes.Callvirt, SetMethod))
        pro.Add(Instruction.Create(OpCodes.Ldsfld, aspect))
        pro.Add(Instruction.Create(OpCodes.Ldloc, argsVar))
        ' FlowBehavior is not read after OnEntry, so the body always runs. In PostSharp, setting
        ' it to Return in OnEntry skips the body and the method answers ReturnValue.
        pro.Add(Instruction.Create(OpCodes.Callvirt, OnEntry))
        For Each ins In pro
            il.InsertBefore(first, ins)
        Next

        ' Success: ReturnValue, OnSuccess (still inside the try, as PostSharp has it).
        Dim final = If(isVoid, Instruction.Create(OpCodes.Ret), Instruction.Create(OpCodes.Ldloc, argsVar))
        il.Append(success)
        If isVoid Then
            il.Emit(OpCodes.Ldnull)
        Else
            il.Emit(OpCodes.Ldloc, retVar)
            If NeedsBox(retType) Then il.Emit(OpCodes.Box, retType)
        End If
        il.Emit(OpCodes.Callvirt, SetReturnValue)
        il.Emit(OpCodes.Ldsfld, aspect)
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Callvirt, OnSuccess)
        il.Emit(OpCodes.Leave, final)

        ' Catch: Exception, OnException, then the FlowBehavior decides.
        Dim catchStart = Instruction.Create(OpCodes.Stloc, exVar)
        Dim rethrow = Instruction.Create(OpCodes.Rethrow)
        Dim leave = Instruction.Create(OpCodes.Leave, final)
        il.Append(catchStart)
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Ldloc, exVar)
        il.Emit(OpCodes.Callvirt, SetException)
        il.Emit(OpCodes.Ldsfld, aspect)
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Callvirt, OnException)
        For Each flow In {FlowReturn, FlowContinue}
            il.Emit(OpCodes.Ldloc, argsVar)
            il.Emit(OpCodes.Callvirt, GetFlow)
            il.Emit(OpCodes.Ldc_I4, flow)
            il.Emit(OpCodes.Beq, leave)
        Next
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Callvirt, GetFlow)
        il.Emit(OpCodes.Ldc_I4, FlowThrow)
        il.Emit(OpCodes.Bne_Un, rethrow)
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Callvirt, GetException)
        il.Emit(OpCodes.Throw)
        il.Append(rethrow)
        il.Append(leave)

        ' Finally: OnExit.
        Dim finallyStart = Instruction.Create(OpCodes.Ldsfld, aspect)
        il.Append(finallyStart)
        il.Emit(OpCodes.Ldloc, argsVar)
        il.Emit(OpCodes.Callvirt, OnExit)
        il.Emit(OpCodes.Endfinally)

        ' The method answers args.ReturnValue (the type's default when it is Nothing).
        il.Append(final)
        If Not isVoid Then
            Dim unbox = Instruction.Create(OpCodes.Unbox_Any, retType)
            il.Emit(OpCodes.Callvirt, GetReturnValue)
            If NeedsBox(retType) Then
                il.Emit(OpCodes.Dup)
                il.Emit(OpCodes.Brtrue, unbox)
                il.Emit(OpCodes.Pop)
                il.Emit(OpCodes.Ldloca, retVar)
                il.Emit(OpCodes.Initobj, retType)
                il.Emit(OpCodes.Ldloc, retVar)
                il.Emit(OpCodes.Ret)
            End If
            il.Append(unbox)
            il.Emit(OpCodes.Ret)
        End If

        body.ExceptionHandlers.Add(New ExceptionHandler(ExceptionHandlerType.Catch) With {
            .TryStart = first, .TryEnd = catchStart, .HandlerStart = catchStart, .HandlerEnd = finallyStart, .CatchType = ExceptionType})
        body.ExceptionHandlers.Add(New ExceptionHandler(ExceptionHandlerType.Finally) With {
            .TryStart = first, .TryEnd = finallyStart, .HandlerStart = finallyStart, .HandlerEnd = final})
        body.OptimizeMacros()
    End Sub

    ''' <summary>
    ''' Loads a custom attribute's value (a constant, enum, Type, array, or an Object argument) onto the stack.
    ''' </summary>
    Private Sub EmitValue(list As List(Of Instruction), type As TypeReference, value As Object)
        If TypeOf value Is CustomAttributeArgument Then
            Dim inner = CType(value, CustomAttributeArgument)
            EmitValue(list, inner.Type, inner.Value)
            If NeedsBox(inner.Type) Then list.Add(Instruction.Create(OpCodes.Box, Target.ImportReference(inner.Type)))
        ElseIf value Is Nothing Then
            list.Add(Instruction.Create(OpCodes.Ldnull))
        ElseIf TypeOf value Is String Then
            list.Add(Instruction.Create(OpCodes.Ldstr, CStr(value)))
        ElseIf TypeOf value Is TypeReference Then
            list.Add(Instruction.Create(OpCodes.Ldtoken, Target.ImportReference(CType(value, TypeReference))))
            list.Add(Instruction.Create(OpCodes.Call, GetTypeFromHandle))
        ElseIf TypeOf value Is CustomAttributeArgument() Then
            Dim items = CType(value, CustomAttributeArgument())
            Dim elem = Target.ImportReference(CType(type, ArrayType).ElementType)
            list.Add(Instruction.Create(OpCodes.Ldc_I4, items.Length))
            list.Add(Instruction.Create(OpCodes.Newarr, elem))
            For i = 0 To items.Length - 1
                list.Add(Instruction.Create(OpCodes.Dup))
                list.Add(Instruction.Create(OpCodes.Ldc_I4, i))
                EmitValue(list, items(i).Type, items(i).Value)
                list.Add(Instruction.Create(OpCodes.Stelem_Any, elem))
            Next
        ElseIf TypeOf value Is Boolean Then
            list.Add(Instruction.Create(OpCodes.Ldc_I4, If(CBool(value), 1, 0)))
        ElseIf TypeOf value Is Char Then
            list.Add(Instruction.Create(OpCodes.Ldc_I4, AscW(CChar(value))))
        ElseIf TypeOf value Is Single Then
            list.Add(Instruction.Create(OpCodes.Ldc_R4, CSng(value)))
        ElseIf TypeOf value Is Double Then
            list.Add(Instruction.Create(OpCodes.Ldc_R8, CDbl(value)))
        ElseIf TypeOf value Is Long Then
            list.Add(Instruction.Create(OpCodes.Ldc_I8, CLng(value)))
        ElseIf TypeOf value Is ULong Then
            list.Add(Instruction.Create(OpCodes.Ldc_I8, BitConverter.ToInt64(BitConverter.GetBytes(CULng(value)), 0)))
        ElseIf TypeOf value Is UInteger Then
            list.Add(Instruction.Create(OpCodes.Ldc_I4, BitConverter.ToInt32(BitConverter.GetBytes(CUInt(value)), 0)))
        Else
            list.Add(Instruction.Create(OpCodes.Ldc_I4, Convert.ToInt32(value)))
        End If
    End Sub

    ''' <summary>
    ''' PostSharp's members name mscorlib 2.0 (it is built for .NET 3.5): their imports use the target's own core library.
    ''' </summary>
    Private NotInheritable Class CorlibImporterProvider
        Implements IMetadataImporterProvider

        Public Function GetMetadataImporter(target As ModuleDefinition) As IMetadataImporter Implements IMetadataImporterProvider.GetMetadataImporter
            Return New CorlibImporter(target)
        End Function

    End Class

    Private NotInheritable Class CorlibImporter
        Inherits DefaultMetadataImporter

        Public Sub New(target As ModuleDefinition)
            MyBase.New(target)
        End Sub

        Public Overrides Function ImportReference(name As AssemblyNameReference) As AssemblyNameReference
            If name.Name = "mscorlib" Then Return CType([module].TypeSystem.CoreLibrary, AssemblyNameReference)
            Return MyBase.ImportReference(name)
        End Function

    End Class

End Class
