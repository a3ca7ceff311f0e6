' Stands in for the mail server's command-line option parser: a small working replacement of the
' members that the program calls.
Imports System.IO

Namespace MailEnable.CommandLine

    ''' <summary>
    ''' Options given as -name or -name:value. The value is all that follows the first colon, and when
    ''' an option is given twice the last value counts: a bare repeat keeps it. Arguments that don't
    ''' start with - are passed over.
    ''' </summary>
    Public Class Arguments

        Private ReadOnly options As New Dictionary(Of String, String)()

        ''' <summary>The program's name: the file name of the first argument, without its extension.</summary>
        Public ReadOnly Property CommandInvoked As String

        ''' <param name="args">As Environment.GetCommandLineArgs() returns them: the program's own path first.</param>
        Public Sub New(args As String())
            CommandInvoked = Path.GetFileNameWithoutExtension(args(0))
            For Each arg As String In args.Skip(1).Where(Function(candidate) candidate.StartsWith("-"))
                Dim colon As Integer = arg.IndexOf(":"c)
                If colon < 0 Then
                    options.TryAdd(arg.Substring(1), String.Empty)
                Else
                    options(arg.Substring(1, colon - 1)) = arg.Substring(colon + 1)
                End If
            Next
        End Sub

        Public Function OptionSpecified(name As String) As Boolean
            Return options.ContainsKey(name)
        End Function

        ''' <summary>The option's value; String.Empty for an option given without one.</summary>
        Public Function GetOption(name As String) As String
            Return options(name)
        End Function

    End Class

End Namespace
