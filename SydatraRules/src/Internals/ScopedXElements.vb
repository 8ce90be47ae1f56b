' Defines, looks up and removes named XML elements across the Context's scopes, using GetScope and
' GetScopes from ScopeSelector. Defining and removing act on the single scope chosen for the node,
' while lookup and IsDefined search the scopes in GetScopes order. GetElement can also take its id
' from a term that is evaluated when the lookup runs.
Imports Sydatra.Rules.Internals
Imports System.Xml.Linq

Namespace Internals

    ''' <summary>
    ''' Maintains a list of <see cref="XElement" /> instances, which can be accessed
    ''' using their associated string identifiers.
    ''' </summary>
    Friend NotInheritable Class ScopedXElements
        Inherits ScopeSelector

        Friend Sub New(ByVal ctx As Context)
            MyBase.New(ctx)
        End Sub

        Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal element As XElement)
            Dim scope As Scope = GetScope(node)
            ' A duplicate id is rejected only within the same scope; an element with the same name
            ' in another scope is allowed.
            If scope.XElements.IsDefined(id) Then
                Throw New RuleException(node, My.Resources.ERR_XML_ALREADY_DEFINED, id)
            End If
            scope.XElements.Define(id, element)
        End Sub

        Friend Function GetElement(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As XElement
            ' When idTerm is given, its evaluated string replaces the literal id entirely.
            id = GetElementID(id, idTerm)
            Dim element As XElement = Nothing

            For Each scope As Scope In GetScopes(node)
                ' The first scope that holds the id wins, so it hides any element with that id in
                ' later scopes.
                If scope.XElements.GetObject(id, element) Then
                    Return element
                End If
            Next

            Throw New RuleException(node, My.Resources.ERR_XML_NOT_DEFINED, id)
        End Function

        Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
            For Each scope As Scope In GetScopes(node)
                If scope.XElements.IsDefined(id) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
            GetScope(node).XElements.Undefine(id)
        End Sub

        Friend Function GetDefined(ByVal node As TreeNode) As String
            Return GetScope(node).XElements.GetDefined()
        End Function

        Friend Function HasDefined(ByVal node As TreeNode) As Boolean
            Return GetScope(node).XElements.HasDefined()
        End Function

        Private Function GetElementID(ByVal id As String, ByVal idTerm As Term) As String
            ' Without a term, the literal id is used with no blank check.
            If idTerm Is Nothing Then Return id
            id = idTerm.GetString(Me.Context)
            ' A term that evaluates to Nothing, an empty string or whitespace is a rule error
            ' reported at the term's own node.
            If String.IsNullOrWhiteSpace(id) Then
                Throw New RuleException(idTerm.Node, My.Resources.ERR_XML_ID_REQUIRED)
            End If
            Return id
        End Function

    End Class
End Namespace
