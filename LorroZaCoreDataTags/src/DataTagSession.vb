Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports LorroZa.Core.DataTags.Handlers
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Resources
Imports LorroZa.Core.Security

''' <summary>Controls the data tag session and processes data tags</summary>
Public NotInheritable Class DataTagSession
    Inherits DataTagHandler

    ''' <summary>
    ''' Matches text between double brackets with no bracket inside, so tags cannot nest. In
    ''' "[[[a]]]" only "[[a]]" matches and the outer brackets stay.
    ''' </summary>
    Private Const PATTERN As String = "\[\[([^\[\]]+)\]\]"

    Private ReadOnly DataHandler As DataHandler
    Private ReadOnly EntCache As EntityCache
    Private ReadOnly ExtCache As ExtensionCache
    ''' <summary>
    ''' Created on first resource lookup without thread-safe initialization, so one session must
    ''' not be used from several threads at once.
    ''' </summary>
    Private ReadOnly ResCache As New Lazy(Of ResourceCache)(False)
    Private ReadOnly ExtSession As ExtensionSession
    Private ReadOnly Variables As New LocalVariableStack()
    Private _Parent As EntityBase
    Friend ReadOnly Property Parent As EntityBase
        Get
            Return _Parent
        End Get
    End Property

    Private Shared _Regex As New Regex(PATTERN)
    ''' <summary>Gets the regex pattern for finding data tags in the text</summary>
    Public Shared ReadOnly Property Regex As Regex
        Get
            Return _Regex
        End Get
    End Property

    ''' <summary>Constructs a new DataTagSession with optional provided <see cref="DataHandler"></see>, <see cref="EntityCache"></see>, and <see cref="ExtensionCache"></see></summary>
    ''' <param name="dataHandler">Optionally provided data hanlder instance</param>
    ''' <param name="entCache">Optionally provided entity cache instance to use</param>
    ''' <param name="extCache">Optionally provided extension cache instance to use</param>
    Public Sub New(Optional dataHandler As DataHandler = Nothing, Optional entCache As EntityCache = Nothing, Optional extCache As ExtensionCache = Nothing, Optional parent As EntityBase = Nothing)
        Me.DataHandler = If(dataHandler, New DataHandler())
        Me.EntCache = If(entCache, New EntityCache())
        Me.ExtCache = If(extCache, New ExtensionCache())
        Me._Parent = parent
        ' Bound to the extension session current at construction. Later lookups use it even if
        ' the current one changes.
        Me.ExtSession = ExtensionSession.GetCurrent()

        ' Handlers are shared instances. A key claimed by two of them resolves to the one
        ' registered later in this list.
        Register(DataTagHandler(Of DocumentTypeHandler).Instance)
        Register(DataTagHandler(Of EntityHandler).Instance)
        Register(DataTagHandler(Of EntityTypeHandler).Instance)
        Register(DataTagHandler(Of ExtensionHandler).Instance)
        Register(DataTagHandler(Of GroupHandler).Instance)
        Register(DataTagHandler(Of LocalVariableHandler).Instance)
        Register(DataTagHandler(Of PluginHandler).Instance)
        Register(DataTagHandler(Of ProcessHandler).Instance)
        Register(DataTagHandler(Of ResourceHandler).Instance)
        Register(DataTagHandler(Of SystemHandler).Instance)
        Register(DataTagHandler(Of ThemeHandler).Instance)
        Register(DataTagHandler(Of UserHandler).Instance)
    End Sub

    ''' <summary>Handles an error that occurs during data tag processing and returns a string for display</summary>
    ''' <param name="ex">The resultant <see cref="DataTagException"></see></param>
    Public Delegate Function ErrorHandler(ex As DataTagException) As String

    ''' <summary>Gets the value of a data tag as an object reference</summary>
    ''' <param name="tag">The data tag being parsed</param>
    Public Function GetObject(tag As String, Optional entID As Integer? = Nothing, Optional rowID As Integer = 0, Optional ByRef failed As Boolean = False, Optional handler As ErrorHandler = Nothing) As Object
        Dim url As New DataTagURL(tag)
        Return GetObject(url, entID, rowID, failed, handler)
    End Function

    ''' <summary>Gets the value of a data tag as a string</summary>
    ''' <param name="tag">The data tag being parsed</param>
    Public Function GetString(tag As String, Optional entID As Integer? = Nothing, Optional rowID As Integer = 0, Optional ByRef failed As Boolean = False, Optional handler As ErrorHandler = Nothing) As String
        failed = False
        Try
            Dim url As New DataTagURL(tag)
            Dim value As Object = GetObject(url, entID, rowID, failed, handler)
            ' Lookup failures are already turned into text by GetObject and still pass through
            ' Convert, so that text is encoded like a value. The catch below covers failures
            ' outside the lookup, such as an unrecognized encoding, and its text is not
            ' encoded.
            Return Me.DataHandler.Convert(url, value)
        Catch ex As DataTagException
            failed = True
            If (handler Is Nothing) Then handler = AddressOf DataHandler.Convert
            Return handler(ex)
        End Try
    End Function

    ''' <summary>Determines if the given text contains data tags</summary>
    Public Shared Function ContainsTags(text As String) As Boolean
        If (String.IsNullOrWhiteSpace(text)) Then Return False
        Return Regex.IsMatch(text)
    End Function

    ''' <summary>Replaces the data tags in the given text with their values</summary>
    ''' <param name="text">The text containing data tags</param>
    ''' <param name="entID">Optional EntID used as the parent EntID for all data tags within the text</param>
    ''' <param name="rowID">Optional RowID used as the parent RowID for all data tags within the text</param>
    ''' <param name="errors">Optional list of errors</param>
    Public Function ReplaceTags(text As String, Optional entID As Integer? = Nothing, Optional rowID As Integer = 0, Optional ByRef errors As List(Of String) = Nothing) As String
        If (String.IsNullOrWhiteSpace(text)) Then Return text
        ' Matches are taken once from the original text, so a replacement that itself contains
        ' a tag is not expanded.
        Dim matches As MatchCollection = Regex.Matches(text)

        If (matches.Count > 0) Then
            Dim str As StringBuilder = New StringBuilder(text)
            ' Replacing from the last match backwards keeps the indexes of earlier matches
            ' valid while replacement lengths differ.
            For i As Integer = matches.Count - 1 To 0 Step -1
                Dim m As Match = matches(i)
                Dim tag As String = m.Groups(1).Value
                ' Entities inside a tag are decoded before parsing, so "&amp;" in a tag reads
                ' as "&".
                tag = HttpUtility.HtmlDecode(tag)

                Dim failed As Boolean = False
                ' No error handler is passed, so failures insert the default "[ERROR code:
                ' message]" text. The same text goes into errors when a list is given.
                Dim replacement As String = GetString(tag, entID, rowID, failed)
                If (failed) Then If (errors IsNot Nothing) Then errors.Add(replacement)
                str.Remove(m.Index, m.Length)
                ' A Nothing value removes the tag without leaving text.
                If (replacement IsNot Nothing) Then str.Insert(m.Index, replacement)
            Next
            text = str.ToString()
        End If

        Return text
    End Function

    ''' <summary>Pops the current set of local variables off the stack</summary>
    Public Sub PopVariables()
        ' Calls must pair with PushVariables. GetVariables reads the set on top.
        Me.Variables.Pop()
    End Sub

    ''' <summary>Pushes a new set of local variables onto the stack</summary>
    ''' <param name="vars">The local variables</param>
    Public Sub PushVariables(vars As LocalVariables)
        Me.Variables.Push(vars)
    End Sub

    Friend Function GetCachedEntity(entID As Integer, customID As String) As EntityBase
        Return EntCache.GetEntity(entID, customID)
    End Function

    Friend Function GetCachedEntity(entID As Integer, Optional depth As Integer = 0) As EntityBase
        Return EntCache.GetEntity(entID, depth)
    End Function

    Friend Function GetCachedExtension(extId As String) As Extension
        Return ExtCache.GetExtension(extId)
    End Function

    Friend Function GetCachedColumn(extId As String, colId As String) As ExtensionColumn
        Return ExtCache.GetExtensionColumn(extId, colId)
    End Function

    Friend Function GetDAO(ext As Extension, entID As Integer, Optional rowID As Integer = 0) As ExtensionDAO
        ' Only list extensions use the row id; others always read row 0.
        If Not ext.IsList Then rowID = 0
        Return ExtSession.GetDAL(entID, rowID).GetDAO(ext)
    End Function

    Friend Function GetObject(col As ExtensionColumn, entID As Integer, Optional rowID As Integer = 0) As Object
        Return GetDAO(col.Extension, entID, rowID).GetObject(col.Id, False)
    End Function

    Friend Function GetResource(path As String, validate As Func(Of Resource, Boolean)) As Resource
        Return ResCache.Value.GetResource(path, validate)
    End Function

    Friend Function GetVariables() As LocalVariables
        Return Variables.Peek()
    End Function

    Private Function GetObject(url As DataTagURL, entID As Integer?, rowID As Integer, ByRef failed As Boolean, handler As ErrorHandler) As Object
        Try
            failed = False
            Dim path As New DataTagPath(Me, url, entID, rowID)
            Return Me.GetData(path)
        Catch ex As DataTagException
            ' Error codes the tag marks as ignored return the URL fragment instead of error
            ' text and leave failed False. ReplaceTags therefore does not list them.
            If (ex.IsIgnored) Then Return ex.URL.Fragment
            failed = True
            If (handler Is Nothing) Then handler = AddressOf DataHandler.Convert
            Return handler(ex)
        End Try

    End Function

End Class
