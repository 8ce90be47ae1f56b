Imports LorroZa.Web.UI.Canvas.Elements
Namespace Rules

    ''' <summary>
    ''' Represents a list of RuleScriptReferenceUIO objects.
    ''' </summary>
    Public Class ScriptReferencesUIO

        ''' <summary>
        ''' Gets or sets the list of references on the rule
        ''' </summary>
        Public Property FromCanvas As CanvasReferenceCollection

        ''' <summary>
        ''' Gets or sets the list of references on the scripts that use the rule script
        ''' </summary>
        Public Property FromScripts As ScriptReferenceCollection

        ''' <summary>
        ''' Gets or sets the list of references on the scripts that the rule script uses
        ''' </summary>
        Public Property ToScripts As ScriptReferenceCollection

    End Class

    ''' <summary>
    ''' Represents a reference to a specific area of the canvas.
    ''' </summary>
    Public NotInheritable Class CanvasReferenceUIO

        ''' <summary>
        ''' The id of the document.
        ''' </summary>
        Public Property DocumentId As Guid


        ''' <summary>
        ''' The id of the element.
        ''' </summary>
        Public Property ElementId As Guid?


        ''' <summary>
        ''' The type of the document.
        ''' </summary>
        Public Property Type As String


        ''' <summary>
        ''' The type of form the reference was referred from.
        ''' </summary>
        Public Property FormType As String

        ''' <summary>
        ''' The name of the form the reference was referred from.
        ''' </summary>
        Public Property FormName As String

    End Class

    ''' <summary>
    ''' Represents a collection of CanvasReferenceUIO objects.
    ''' </summary>
    Public NotInheritable Class CanvasReferenceCollection
        Inherits List(Of CanvasReferenceUIO)

    End Class

    ''' <summary>
    ''' Identifies one rule script at either end of a reference, as listed in FromScripts or
    ''' ToScripts. ScriptIds is not initialized here, so it stays Nothing until a caller assigns a
    ''' list.
    ''' </summary>
    Public NotInheritable Class ScriptReferenceUIO
        ''' <summary>
        ''' Gets or sets the ID of the RuleScript.
        ''' </summary>
        Public Property Id As Guid

        ''' <summary>
        ''' Gets or sets the Name of the RuleScript.
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the Category of the RuleScript.
        ''' </summary>
        Public Property Category As String

        ''' <summary>
        ''' Gets or set the ID(s) of the script types for scrip references
        ''' </summary>
        Public Property ScriptIds As List(Of Guid)
    End Class

    ''' <summary>
    ''' Holds the entries for ScriptReferencesUIO.FromScripts and ToScripts. It is a plain List, so
    ''' it keeps insertion order and accepts duplicate entries.
    ''' </summary>
    Public NotInheritable Class ScriptReferenceCollection
        Inherits List(Of ScriptReferenceUIO)
    End Class
End Namespace
