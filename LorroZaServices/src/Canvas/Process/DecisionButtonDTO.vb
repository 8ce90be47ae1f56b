Imports System.Runtime.Serialization

Namespace Canvas.Process

    ''' <summary>
    ''' Data transfer object of the business rule that decides which transitions are available to process a case.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="DecisionButton")>
    Public NotInheritable Class DecisionButtonDTO
        Inherits ElementDTO

        ''' <summary>
        ''' Gets or sets the decision of the process.
        ''' </summary>
        ''' <value>The decision.</value>
        <DataMember()>
        Public Property Decision As String

        ''' <summary>
        ''' Label of business rule.
        ''' </summary>
        ''' <value>The label.</value>
        <DataMember()>
        Public Property Label As String

        ''' <summary>
        ''' Tooltip of business rule.
        ''' </summary>
        ''' <value>The tooltip.</value>
        <DataMember()>
        Public Property Tooltip As String

        ''' <summary>
        ''' Enabled state of business rule
        ''' </summary>
        ''' <value>The enabled.</value>
        <DataMember()>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Gets or sets the default label of business rule.
        ''' </summary>
        ''' <value>The default label.</value>
        <DataMember()>
        Public Property DefaultLabel As String

        ''' <summary>
        ''' Gets or sets the ID of decisionmap node.
        ''' </summary>
        ''' <value>The decision identifier.</value>
        <DataMember()>
        Public Property DecisionID As Integer?

        ''' <summary>
        ''' Defines the errors a <see cref="DecisionButtonDTO"/> can have.
        ''' </summary>
        Public Enum [Error] As Integer

            ''' <summary>
            ''' The decision is empty.
            ''' </summary>
            Decision

        End Enum
    End Class
End Namespace
