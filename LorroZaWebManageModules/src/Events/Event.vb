' Describes a logged event and shows it in two feature panels. EventUIO holds the record, and each
' feature's Load runs the base load before copying values from Target, an EventUIO.
' EventDetailFeature puts the details text in a read-only Ace text editor. EventGeneralFeature
' shows the other fields as separate string and text-area editors, with EventDate turned into
' text.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Events
    Public Class EventUIO
        Public Property Id As Long
        Public Property EventDate As Date
        Public Property Level As String
        Public Property Category As String
        Public Property Message As String
        Public Property Details As String
        Public Property URL As String
        Public Property UserAgent As String
        Public Property UserName As String
    End Class

    <AceTextEditor("Details", [ReadOnly]:=True)>
    Public Class EventDetailFeature
        Inherits Feature(Of EventUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' AllowHtml lets MVC request validation accept HTML markup posted for this property, which
        ''' event details may contain.
        ''' </summary>
        <AllowHtml>
        Public Property Details As String

        Public Overrides Sub Load()
            MyBase.Load()
            Details = Target.Details
        End Sub
    End Class

    <ResourceResolvers.ResourceAssignment(GetType(Features), "Event")>
    Public Class EventGeneralFeature
        Inherits Feature(Of EventUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Modifiers.Order(1)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property Level As String

        <Modifiers.Order(2)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property Category As String

        <Modifiers.Order(3)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property UserName As String

        <Modifiers.Order(4)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property EventDate As String

        <Modifiers.Order(5)>
        <Modifiers.Lock(Disabled:=False)>
        <TextAreaEditor(Height:=60)>
        Public Property Message As String

        ''' <summary>
        ''' Order numbering starts again at 1 here, so Url and UserAgent share order values with
        ''' Level and Category.
        ''' </summary>
        <Modifiers.Order(1)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property Url As String

        <Modifiers.Order(2)>
        <Modifiers.Lock(Disabled:=False)>
        <StringEditor>
        Public Property UserAgent As String

        Public Overrides Sub Load()
            MyBase.Load()

            With Target
                ' Date.ToString() with no format uses the current culture, so the shown text
                ' depends on the server's culture settings.
                EventDate = .EventDate.ToString()
                Level = .Level
                Category = .Category
                Message = .Message
                Url = .URL
                UserAgent = .UserAgent
                UserName = .UserName
            End With
        End Sub
    End Class
End Namespace
