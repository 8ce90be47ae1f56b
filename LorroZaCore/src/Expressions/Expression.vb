' Holds a parsed expression tree together with the tag and function names found while parsing it,
' and evaluates that tree against either an entity or a ready-made context.
Imports Sydatra


Namespace Expressions


  Public NotInheritable Class Expression

    Private ReadOnly Node As ExpressionNode


    Public ReadOnly Property TagReferences As Tags.TagSet

    Public ReadOnly Property FunctionReferences As Tags.TagSet


    Friend Sub New(node As ExpressionNode, tagRefs As Tags.TagSet, funcRefs As Tags.TagSet)

      Me.Node = node
      _TagReferences = tagRefs
      _FunctionReferences = funcRefs

    End Sub

    ''' <summary>
    ''' Wraps the entity in a new ExpressionContext on every call before handing it to the root
    ''' node.
    ''' </summary>
    Public Function Evaluate(ent As EntityBase) As Boolean

      Return Node.Evaluate(New ExpressionContext(ent))

    End Function


    Public Function Evaluate(ctx As ExpressionContext) As Boolean

      Return Node.Evaluate(ctx)

    End Function


    Public Overrides Function ToString() As String

      Return Node.ToString()

    End Function

  End Class


End Namespace
