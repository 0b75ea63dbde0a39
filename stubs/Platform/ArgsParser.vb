' Stand-in for the maker's Utilities.Environment argument parser: only what the console calls.
Namespace Utilities.Environment

    ''' <summary>One parsed switch: its name and its parameters.</summary>
    Public Class [Option]
        Public Property Command As String
        Public Property Parameters As New List(Of String)
    End Class

    ''' <summary>
    ''' A token starting with the prefix starts an option: Command is the rest up to the first ':',
    ''' the text after ':' is its first parameter, and the following tokens that don't start with
    ''' the prefix are its further parameters.
    ''' </summary>
    Public Class ArgsParser
        Private ReadOnly _prefix As String

        Public Sub New(ByVal prefix As String)
            _prefix = prefix
        End Sub

        Public Function Parse(ByVal args() As String) As IList(Of [Option])
            Dim options As New List(Of [Option])
            For Each arg As String In args
                If arg.StartsWith(_prefix, StringComparison.Ordinal) Then
                    Dim text As String = arg.Substring(_prefix.Length)
                    Dim colon As Integer = text.IndexOf(":"c)
                    Dim [option] As New [Option] With {.Command = If(colon < 0, text, text.Substring(0, colon))}
                    If colon >= 0 Then [option].Parameters.Add(text.Substring(colon + 1))
                    options.Add([option])
                ElseIf options.Count > 0 Then
                    options(options.Count - 1).Parameters.Add(arg)
                End If
            Next
            Return options
        End Function
    End Class

End Namespace
