Namespace CLI

    ''' <summary>
    ''' Represents exceptions when executing console commands
    ''' </summary>
    ''' <seealso cref="Sydatra.CoreException" />
    Public Class CommandException
        Inherits CoreException

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CommandException"/> class
        ''' </summary>
        ''' <param name="message">The message that describes the error.</param>
        Public Sub New(message As String)
            ' The message goes to the base class unchanged; catching CoreException also catches
            ' this type.
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CommandException"/> class
        ''' </summary>
        ''' <param name="format">A composite format string.</param>
        ''' <param name="args">An Object array containing zero or more objects to format.</param>
        Public Sub New(format As String, ParamArray args() As Object)
            ' The format string and its arguments both go to the base constructor; this class does
            ' no formatting of its own.
            MyBase.New(format, args)
        End Sub

    End Class

End Namespace
