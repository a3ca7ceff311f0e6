Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>Runs the built program as a process on a postoffice root of each test's own, and reads what it prints.</summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own empty postoffice root.
    ''' Dispose deletes that root with everything the test and the program wrote into it.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' The mailbox jsmith of postoffice Office. Run points POSTOFFICES_PATH at root, and that is
    ''' where the program looks for it.
    ''' </summary>
    Private ReadOnly mailbox As String = Path.Combine(root, "Office", "jsmith")

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Only standard output is captured. It is read to the end before WaitForExit, because waiting
    ''' first can hang once the program fills the pipe's buffer.
    ''' </summary>
    Private Function Run(ParamArray args As String()) As String
        Dim start As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "MailboxMailboxSearchingCLI.dll"))
        For Each arg As String In args
            start.ArgumentList.Add(arg)
        Next
        start.Environment("POSTOFFICES_PATH") = root
        Using program As Process = Process.Start(start)
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    Private Function RunOnMailbox(ParamArray args As String()) As String
        ' Prepends the options that pick the test mailbox, so each test passes only the options it
        ' is about.
        Return Run({"-m:jsmith", "-po:Office"}.Concat(args).ToArray())
    End Function

    Private Function WriteMessage(folder As String, id As String, from As String, subject As String, received As DateTime,
                                  body As String, Optional attachment As String = Nothing) As String
        Dim file As String = Path.Combine(mailbox, folder, id & ".eml")
        ' {2:r} writes the date in RFC 1123 form. {3} adds a multipart Content-Type header only
        ' when an attachment is given. The blank line that ends the headers comes from the vbCrLf
        ' that is added when the file is written.
        Dim headers As String = String.Format("From: {0}{4}To: John Smith <jsmith@example.com>{4}Subject: {1}{4}Date: {2:r}{4}{3}",
                                              from, subject, received, If(attachment Is Nothing, String.Empty,
                                              "Content-Type: multipart/mixed; boundary=b" & vbCrLf), vbCrLf)
        If attachment IsNot Nothing Then
            ' Turns the body into two parts separated by boundary b: a plain-text part with the
            ' body, and an attachment part whose content is the word data.
            body = String.Format("--b{1}Content-Type: text/plain{1}{1}{0}{1}--b{1}Content-Disposition: attachment; filename={2}{1}{1}data{1}--b--",
                                 body, vbCrLf, attachment)
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, headers & vbCrLf & body & vbCrLf)
        Return file
    End Function

    ''' <summary>The item ids that a search lists, in its order.</summary>
    Private Function Found(output As String) As String()
        ' Result lines look like "Inbox\1 : <received>", with the subject on the next line. The
        ' text before " : " is the folder path and item id. Splitting on vbLf leaves any \r at the
        ' end of each line, but never in the id part.
        Return output.Split(vbLf).Where(Function(line) line.Contains(" : ")).Select(Function(line) line.Split(" : ")(0)).ToArray()
    End Function

    <Fact>
    Public Sub OptionsAreCheckedBeforeAnythingRuns()
        ' With no options at all, all three missing-argument errors are printed together, followed
        ' by the usage text.
        Dim output As String = Run()
        Assert.Contains("Missing required argument: m.", output)
        Assert.Contains("Missing required argument: po.", output)
        Assert.Contains("Missing required argument: s or i.", output)
        Assert.Contains("Usage: MailboxMailboxSearchingCLI -m:<Mailbox>", output)

        WriteMessage("Inbox", "1", "Anna <anna@example.com>", "Hello", #3/4/2013#, "x")
        ' The option values are checked before indexing or searching starts. A bad -a value
        ' therefore stops the run, even though -i and -s are both given.
        output = RunOnMailbox("-i", "-s:x", "-a:notadate")
        Assert.Contains("Invalid argument value: a.", output)
        Assert.Contains("Usage: ", output)
        Assert.DoesNotContain("Indexing jsmith", output)
        Assert.DoesNotContain("Searching jsmith", output)
    End Sub

    <Fact>
    Public Sub MissingMailboxOrPostofficeIsReported()
        Directory.CreateDirectory(mailbox)
        ' Covers both an unknown mailbox in an existing postoffice and an unknown postoffice. In
        ' both cases that message is the whole output.
        Assert.Equal("Mailbox does not exist.", Run("-m:nobody", "-po:Office", "-i").Trim())
        Assert.Equal("Mailbox does not exist.", Run("-m:jsmith", "-po:Nowhere", "-i").Trim())
    End Sub

    <Fact>
    Public Sub IndexingAddsNewMessagesAndRemovesGoneOnes()
        WriteMessage("Inbox", "1", "Anna <anna@example.com>", "Budget", #3/4/2013#, "x")
        Dim gone As String = WriteMessage("Inbox", "2", "Bob <bob@example.com>", "Lunch", #3/5/2013#, "x")
        WriteMessage(Path.Combine("Inbox", "Projects"), "3", "Carla <carla@example.com>", "Roadmap", #3/6/2013#, "x")

        ' The first run indexes all three messages, including the one in the nested folder
        ' Inbox\Projects. A second run with nothing changed adds nothing.
        Dim output As String = RunOnMailbox("-i")
        Assert.Contains("Indexing jsmith@Office (updating)...", output)
        Assert.Contains("jsmith@Office: 3 added, 0 updated, 0 removed", output)
        Assert.Contains("Indexing complete (", output)
        Assert.Contains("jsmith@Office: 0 added, 0 updated, 0 removed", RunOnMailbox("-i"))

        File.Delete(gone)
        WriteMessage("Sent Items", "4", "John <jsmith@example.com>", "Minutes", #3/7/2013#, "x")
        ' Deleting message 2 and adding a message in a new folder gives exactly one addition and
        ' one removal on the next update.
        Assert.Contains("jsmith@Office: 1 added, 0 updated, 1 removed", RunOnMailbox("-i"))
        Assert.Equal({"Inbox\Projects\3"}, Found(RunOnMailbox("-s:roadmap")))
    End Sub

    <Fact>
    Public Sub UpdateTrustsEntriesWhileVerifyAndRecreateIndexAgain()
        Dim file As String = WriteMessage("Inbox", "1", "Anna <anna@example.com>", "Budget", #3/4/2013#, "x")
        WriteMessage("Inbox", "2", "Bob <bob@example.com>", "Lunch", #3/5/2013#, "x")
        RunOnMailbox("-i")
        ' Changes message 1's subject in place. Forecast is longer than Budget, so the file's
        ' length and last-write time change, while its name and folder stay the same.
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("Budget", "Forecast"))

        ' A plain update only looks at which message files exist, not whether they changed. So the
        ' edit is not picked up, and the new subject cannot be found yet.
        Assert.Contains("0 added, 0 updated, 0 removed", RunOnMailbox("-i"))
        Assert.Empty(Found(RunOnMailbox("-s:forecast")))
        ' -v makes the update compare each file with its entry, so the edited message is indexed
        ' again. The search in the same run then finds it.
        Dim output As String = RunOnMailbox("-i", "-v", "-s:forecast")
        Assert.Contains("(verifying)", output)
        Assert.Contains("0 added, 1 updated, 0 removed", output)
        Assert.Equal({"Inbox\1"}, Found(output))

        ' Re-creating discards the old index, so both messages count as added again.
        output = RunOnMailbox("-i", "-r", "-o")
        Assert.Contains("(re-creating and optimising)", output)
        Assert.Contains("2 added, 0 updated, 0 removed", output)
        ' When -r and -v are given together, only re-creating is reported.
        Assert.Contains("(re-creating)", RunOnMailbox("-i", "-r", "-v"))
        ' -o with a value sets the search order. Only a bare -o asks for optimising.
        Assert.Contains("(updating)", RunOnMailbox("-i", "-o:Date"))
    End Sub

    <Fact>
    Public Sub SearchNeedsAnIndexThenListsMatches()
        WriteMessage("Inbox", "1", "Anna <anna@example.com>", "Invoice 4471", #3/4/2013 9:15:00 AM#, "Payment is due.")
        WriteMessage("Inbox", "2", "Bob <bob@example.com>", "Lunch", #3/5/2013#, "Friday?")

        ' Searching a mailbox that has never been indexed prints the command that would index it,
        ' and nothing else.
        Dim output As String = RunOnMailbox("-s:invoice")
        Assert.Contains("Mailbox jsmith@Office cannot be searched, because it has not been indexed.", output)
        Assert.Contains("MailboxMailboxSearchingCLI -m:jsmith -po:Office -i -o", output)

        output = RunOnMailbox("-i", "-s:invoice")
        ' Without -f, the search covers Body and Subject.
        Assert.Contains("Searching jsmith@Office for invoice in Body,Subject...", output)
        ' Only message 1 matches: its id and received time, then its subject, then the count.
        Assert.Matches("Inbox\\1 : .+\r?\nInvoice 4471\r?\n1 matches found", output)
    End Sub

    <Fact>
    Public Sub SearchFieldsAreChosenAndCheckedByName()
        WriteMessage("Inbox", "1", "Anna Lee <anna@example.com>", "Invoice", #3/4/2013#, "From Bob, with thanks", "invoice-4471.pdf")
        WriteMessage("Inbox", "2", "Bob Marsh <bob@example.com>", "Lunch", #3/5/2013#, "Anna asked")
        RunOnMailbox("-i")

        ' Message 1's body mentions Bob, but only the From field is searched here, so only message
        ' 2 matches.
        Assert.Equal({"Inbox\2"}, Found(RunOnMailbox("-f:From", "-s:bob")))
        ' Field names are taken in any case, separated by commas. Both messages match, and the
        ' Date order lists the newer one, 5 March, first.
        Assert.Equal({"Inbox\2", "Inbox\1"}, Found(RunOnMailbox("-f:from,BODY", "-s:bob", "-o:Date")))
        Assert.Equal({"Inbox\1"}, Found(RunOnMailbox("-f:AttachmentNames", "-s:invoice-4471.pdf")))
        ' An unknown field or order name ends the run with an error that names it.
        Assert.Matches("Error: .*Colour", RunOnMailbox("-f:Body,Colour", "-s:bob"))
        Assert.Matches("Error: .*Size", RunOnMailbox("-o:Size", "-s:bob"))
    End Sub

    <Fact>
    Public Sub DatesBoundAndOrderTheMatches()
        WriteMessage("Inbox", "jan", "Anna <anna@example.com>", "Report", #1/10/2013#, "quarterly figures")
        WriteMessage("Inbox", "mar", "Anna <anna@example.com>", "Report", #3/10/2013#, "quarterly figures")
        WriteMessage("Inbox", "may", "Anna <anna@example.com>", "Report", #5/10/2013#, "monthly figures")
        RunOnMailbox("-i")

        ' Newest first: May, March, January. Substring(6) removes the "Inbox\" prefix. When -o is
        ' given both with a value and bare, the value Date still applies.
        Assert.Equal({"may", "mar", "jan"}, Found(RunOnMailbox("-s:report", "-o:Date", "-o")).Select(Function(id) id.Substring(6)))
        Dim output As String = RunOnMailbox("-s:report", "-o:date", "-a:2013-02-01", "-b:2013-06-01")
        ' The date bounds are echoed on a second line of the banner, formatted by the current
        ' culture.
        Assert.Contains(String.Format("in Body,Subject{0}  after {1} and before {2}...", vbCrLf, #2/1/2013#, #6/1/2013#), output)
        Assert.Equal({"may", "mar"}, Found(output).Select(Function(id) id.Substring(6)))
        ' The upper bound of 1 February leaves only the January message, although the March
        ' message also contains both words.
        Assert.Equal({"Inbox\jan"}, Found(RunOnMailbox("-s:quarterly report", "-b:2013-02-01")))
    End Sub

End Class
