' Canvas document holding attributes, dynamic properties, elements, a document script and
' variables, with XML conversion through a contract serializer. The design state and the dynamic
' state are each sealed with an HMAC digest: UpdateHash and UpdateHashDynamic store a digest, and
' VerifyHash and VerifyHashDynamic recompute it and throw on mismatch. Loading and cache clearing
' delegate to the elements, script and variables. GetReferences collects the script, system
' variable and report references into a compact refs XML string.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", Name:="Document")>
    Public NotInheritable Class DocumentContent
        Implements IComponent
        ''' <summary>
        ''' Attribute key whose value holds the tab order, rewritten by UpdateTabIndexes when
        ''' elements receive new IDs.
        ''' </summary>
        Private Const TabIndexes As String = "TabIndexes"

        <DataMember(Order:=1)>
        Public Property Attributes As New Attributes Implements IComponent.Attributes

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Dynamics As New DynamicPropertyList Implements IComponent.Dynamics

        <DataMember(Order:=3, EmitDefaultValue:=False)>
        Public Property Elements As New ElementCollection

        <DataMember(Order:=4, EmitDefaultValue:=False)>
        Public Property Script As New DocumentScript

        <DataMember(Order:=5, EmitDefaultValue:=False)>
        Public Property Variables As New CanvasVariableMap

        <DataMember(Order:=6, EmitDefaultValue:=False)>
        Public Property Hash As String

        ''' <summary>
        ''' ID, Type, SessionID and DynamicHash carry no DataMember, so XML from ToXML leaves them
        ''' out. After FromXML, DynamicHash is Nothing and VerifyHashDynamic throws until
        ''' UpdateHashDynamic has run.
        ''' </summary>
        Public Property ID As Guid

        Public Property [Type] As Services.Canvas.CanvasType

        Public Property SessionID As Guid?

        Public Property DynamicHash As String

        ''' <summary>
        ''' Gets all elements that can have their instances destroyed.
        ''' </summary>
        Public Function GetDestroyableElements() As IEnumerable(Of Element)
            Return Elements.Where(Function(ii) ii.IsDestroyable)
        End Function

        ''' <summary>
        ''' Gets the control with the requested ID.
        ''' </summary>
        Public Function GetElement(Of T As Element)(id As Guid) As T
            Return Elements.GetValue(id)
        End Function

        Public Function GetElements(Of T As Element)() As IEnumerable(Of T)
            Return Elements.OfType(Of T)
        End Function

        Public Function GetElements(Of T As Element)(predicate As Func(Of T, Boolean)) As IEnumerable(Of T)
            Return Elements.OfType(Of T).Where(predicate)
        End Function

        ''' <summary>
        ''' Checks if any elements of the specified types are present.
        ''' </summary>
        Public Function HasElements(Of T As Element)() As Boolean
            Return Elements.OfType(Of T).Any
        End Function

        ''' <summary>
        ''' Checks if any elements of the specified type pass the given predicate.
        ''' </summary>
        Public Function HasElements(Of T As Element)(predicate As Func(Of T, Boolean)) As Boolean
            Return Elements.OfType(Of T).Any(predicate)
        End Function

        ''' <summary>
        ''' Checks if all elements are allowed on this canvas.
        ''' </summary>
        Public Function IsAllowed() As Boolean
            Return Elements.IsAllowed([Type])
        End Function

        Public Sub LoadActual(ctx As ICanvasContext)
            Elements.LoadActual(ctx)
        End Sub

        ''' <summary>
        ''' Refreshes design-time data of the script, the elements and the variables, whereas
        ''' LoadActual touches only the elements.
        ''' </summary>
        Public Sub LoadDesign()
            Script.LoadDesign()
            Elements.LoadDesign()
            Variables.LoadDesign()
        End Sub

        Public Sub UpdateDynamics()
            Elements.UpdateDynamics(Variables)
        End Sub

        Public Sub UpdateHash()
            ' A new HMAC is created for every call, so no state from an earlier digest carries
            ' into this one.
            Using ihash = New Sydatra.Core.Security.IncrementalHash(Sydatra.Core.Security.Crypto.CreateHMAC())
                Me.Hash = HashDesign(ihash)
            End Using
        End Sub

        Public Sub UpdateHashDynamic()
            Using ihash = New Sydatra.Core.Security.IncrementalHash(Sydatra.Core.Security.Crypto.CreateHMAC())
                Me.DynamicHash = HashDynamic(ihash)
            End Using
        End Sub

        ''' <summary>
        ''' Recomputes the design digest from the current state. Any change to the script ID, the
        ''' elements' design data or the variables since UpdateHash, or a Hash that is Nothing,
        ''' makes the ordinal comparison fail and raises ValidationException.
        ''' </summary>
        Public Sub VerifyHash()
            Dim computed As String
            Using ihash = New Sydatra.Core.Security.IncrementalHash(Sydatra.Core.Security.Crypto.CreateHMAC())
                computed = HashDesign(ihash)
            End Using

            If Not String.Equals(Me.Hash, computed) Then
                Throw New ValidationException("Document hash is not valid.")
            End If
        End Sub

        Public Sub VerifyHashDynamic()
            Dim computed As String
            Using ihash = New Sydatra.Core.Security.IncrementalHash(Sydatra.Core.Security.Crypto.CreateHMAC())
                computed = HashDynamic(ihash)
            End Using

            If Not String.Equals(Me.DynamicHash, computed) Then
                Throw New ValidationException("Document hash is not valid.")
            End If
        End Sub

        ''' <summary>
        ''' Blank or whitespace input yields an empty document instead of reaching the serializer.
        ''' </summary>
        Public Shared Function FromXML(xml As String) As DocumentContent
            If String.IsNullOrWhiteSpace(xml) Then
                Return New DocumentContent
            End If
            Return Sydatra.Core.Internals.ContractSerializer.FromXML(Of DocumentContent)(xml)
        End Function

        ''' <summary>
        ''' A null document gives Nothing, so passing that result to FromXML gives a new empty
        ''' document, not Nothing.
        ''' </summary>
        Public Shared Function ToXML(obj As DocumentContent) As String
            If obj Is Nothing Then
                Return Nothing
            End If
            Return Sydatra.Core.Internals.ContractSerializer.ToXML(obj, False)
        End Function

        Friend Sub ClearCache(ctx As ICanvasContext)
            Elements.ClearCache(ctx)
        End Sub

        Friend Function Clone() As DocumentContent
            Return Sydatra.Core.Internals.ContractSerializer.Clone(Of DocumentContent)(Me)
        End Function

        ''' <summary>
        ''' Builds one ref for the document script, one per distinct system variable ID, one per
        ''' element report and one per element script ID. It returns Nothing when there are none.
        ''' Two variables sharing a SystemVariableID produce one ref, but element script refs are
        ''' not deduplicated.
        ''' </summary>
        Friend Function GetReferences() As String
            Dim items As New List(Of XElement)

            Dim doc = Me.Script
            ' If Script is Nothing the condition evaluates to Nothing, which If treats as false.
            If doc?.ScriptID.HasValue Then
                items.Add(<ref type="Canvas" script=<%= Me.Script.ScriptID.Value.ToString() %>/>)
            End If

            Dim vars As New HashSet(Of Guid)
            For Each v In Me.Variables
                If v.Source = VariableSource.System AndAlso v.SystemVariableID.HasValue Then
                    If vars.Add(v.SystemVariableID.Value) Then
                        items.Add(<ref type="Canvas" sysvar=<%= v.SystemVariableID.Value.ToString() %>/>)
                    End If
                End If
            Next

            For Each e In Me.Elements
                Dim reportReference = TryCast(e, IHasReportReference)
                If reportReference IsNot Nothing Then
                    Dim reportID = reportReference.GetReportID()
                    If reportID.HasValue Then
                        items.Add(<ref type=<%= e.GetDisplayName() %> id=<%= e.ID.ToString() %> report=<%= reportID.Value.ToString() %>/>)
                    End If
                End If

                Dim scriptReference = TryCast(e, IHasScriptReferences)
                If scriptReference IsNot Nothing Then
                    For Each scriptID In scriptReference.GetScriptIDs()
                        items.Add(<ref type=<%= e.GetDisplayName() %> id=<%= e.ID.ToString() %> script=<%= scriptID.ToString %>/>)
                    Next
                End If
            Next

            If items.Count = 0 Then
                Return Nothing
            End If

            ' DisableFormatting keeps the result on one line, such as <refs><ref type="Canvas"
            ' script="..."/></refs>.
            Return (<refs><%= items %></refs>).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Elements.NewIDs returns a map of ID strings, and the tab-order attribute is then
        ''' rewritten with it so that it names the new IDs.
        ''' </summary>
        Friend Sub NewIDs()
            Dim map = Me.Elements.NewIDs()
            Me.UpdateTabIndexes(map)
        End Sub

        ''' <summary>
        ''' Feeds the script ID, then the elements, then the variables into the hash. HashDynamic
        ''' uses the same order, and changing it would invalidate every stored digest.
        ''' </summary>
        Private Function HashDesign(ihash As Sydatra.Core.Security.IncrementalHash) As String
            ihash.Apply(Me.Script.ScriptID)
            Me.Elements.HashDesign(ihash)
            Me.Variables.HashDesign(ihash)
            Return ihash.GetHash()
        End Function

        Private Function HashDynamic(ihash As Sydatra.Core.Security.IncrementalHash) As String
            ihash.Apply(Me.Script.ScriptID)
            Me.Elements.HashDynamic(ihash)
            Me.Variables.HashDynamic(ihash)
            Return ihash.GetHash()
        End Function

        ''' <summary>
        ''' Plain substring replacement of each map key by its value, in map order. A missing or
        ''' blank attribute is left unchanged.
        ''' </summary>
        Private Sub UpdateTabIndexes(map As Dictionary(Of String, String))
            Dim indexes As String = Nothing
            If Me.Attributes.TryGetValue(TabIndexes, indexes) Then
                If Not String.IsNullOrWhiteSpace(indexes) Then
                    For Each kv In map
                        indexes = indexes.Replace(kv.Key, kv.Value)
                    Next

                    Me.Attributes(TabIndexes) = indexes
                End If
            End If
        End Sub

#Region "Serialization"
        ''' <summary>
        ''' The data contract serializer does not run field initializers, and members with
        ''' EmitDefaultValue set to False may be absent from the XML. These members are therefore
        ''' reset to empty instances so that later calls can use them without null checks.
        ''' </summary>
        <OnDeserialized>
        Private Sub OnDeserialized(ctx As StreamingContext)
            If Me.Dynamics Is Nothing Then
                Me.Dynamics = New DynamicPropertyList
            End If
            If Me.Script Is Nothing Then
                Me.Script = New DocumentScript
            End If
            If Me.Variables Is Nothing Then
                Me.Variables = New CanvasVariableMap
            End If
        End Sub
#End Region

    End Class

End Namespace
