' Command-line tool that indexes and/or searches a single mailbox in a given postoffice. Main
' reads its options into local variables and checks the required ones. If any are missing or
' invalid, it prints usage and stops. Otherwise it confirms that the mailbox directory exists,
' then runs the indexing phase if -i was given and the search phase if -s was given, in that
' order, so a combined run searches the freshly updated index. Each phase times itself with one
' shared Stopwatch and traps its own exceptions, so a failed indexing run still lets the search be
' attempted.
Imports System.IO
Imports MailEnable.MailboxSearching
Imports log4net
Imports log4net.Config
Imports System.Diagnostics
Imports MailEnable
Imports MailEnable.CommandLine

Module Module1

    Sub Main()
        Dim mgr As IndexingManager = New IndexingManager()
        ' Logging and the indexing manager are set up before any arguments are parsed, so this
        ' happens even when the run ends by printing usage.
        IndexingManager.InitialiseLogging(Nothing)
        mgr.StartProcessing(True)
        ' log4net's BasicConfigurator attaches a console appender to the root logger, so log
        ' output from here on also reaches the console.
        BasicConfigurator.Configure()


        ' The array from GetCommandLineArgs includes the program name, which the usage text uses
        ' as CommandInvoked.
        Dim parser As Arguments = New Arguments(Environment.GetCommandLineArgs())

        ' Each validation failure below clears this flag instead of returning at once, so every
        ' missing or bad argument is reported together before the usage text.
        Dim complete As Boolean = True

        Dim mailbox As String = String.Empty
        If (parser.OptionSpecified("m")) Then
            mailbox = parser.GetOption("m")
        End If

        Dim postoffice As String = String.Empty
        If (parser.OptionSpecified("po")) Then
            postoffice = parser.GetOption("po")
        End If

        Dim search As String = String.Empty
        If (parser.OptionSpecified("s")) Then
            search = parser.GetOption("s")
        End If

        ' The default is comma separated like user input; the commas are turned into tabs only
        ' when the search is run.
        Dim searchFields As String = "Body,Subject"
        If (parser.OptionSpecified("f")) Then
            searchFields = parser.GetOption("f")
        End If

        ' A bare -o optimises the index (below), so only -o:<SearchOrder> sets the order.
        Dim searchOrder As String = "Relevance"
        If (parser.OptionSpecified("o") AndAlso Not String.IsNullOrEmpty(parser.GetOption("o"))) Then
            searchOrder = parser.GetOption("o")
        End If

        ' MinValue is a sentinel for "no lower bound", and the search phase compares against it to
        ' decide whether to describe an after-restriction. For example, -a:2013-01-01 gives
        ' midnight on that date.
        Dim searchAfter As DateTime = DateTime.MinValue
        If (parser.OptionSpecified("a")) Then
            If (Not DateTime.TryParse(parser.GetOption("a"), searchAfter)) Then
                Console.WriteLine("Invalid argument value: a.")
                complete = False
            End If
        End If

        ' MaxValue is the matching "no upper bound" sentinel. A failed TryParse overwrites it with
        ' MinValue, but the run then stops at the usage check, so that value is never used.
        Dim searchBefore As DateTime = DateTime.MaxValue
        If (parser.OptionSpecified("b")) Then
            If (Not DateTime.TryParse(parser.GetOption("b"), searchBefore)) Then
                Console.WriteLine("Invalid argument value: b.")
                complete = False
            End If
        End If

        ' These three are presence-only switches, and any value attached to them is not read.
        Dim index As Boolean = parser.OptionSpecified("i")
        Dim recreate As Boolean = parser.OptionSpecified("r")
        Dim verify As Boolean = parser.OptionSpecified("v")

        ' This is an exact, case-sensitive match on whole raw arguments. "-o:Date" therefore does
        ' not switch on optimising, and a bare "-o" leaves searchOrder at its default, as the
        ' earlier check requires.
        Dim optimise As Boolean = Environment.GetCommandLineArgs().Contains("-o")

        If (String.IsNullOrEmpty(mailbox)) Then
            Console.WriteLine("Missing required argument: m.")
            complete = False
        End If

        If (String.IsNullOrEmpty(postoffice)) Then
            Console.WriteLine("Missing required argument: po.")
            complete = False
        End If

        ' At least one of search text or indexing must be requested, because otherwise there is no
        ' work to do.
        If (String.IsNullOrEmpty(search) AndAlso Not index) Then
            Console.WriteLine("Missing required argument: s or i.")
            complete = False
        End If

        ' Usage is printed only when validation failed, and the method returns without touching
        ' the mailbox.
        If (Not complete) Then
            Console.WriteLine()
            Console.WriteLine("Usage: {0} -m:<Mailbox> -po:<Postoffice> [-i [-r] [-v] [-o]]", parser.CommandInvoked)
            Console.WriteLine("    [-s:<SearchText> [-f:<SearchFields>] [-o:<SearchOrder>]")
            Console.WriteLine("                     [-a:<SearchAfter>] [-b:<SearchBefore>]]")
            Console.WriteLine()
            Console.WriteLine("{0} accepts the following commands:", parser.CommandInvoked)
            Console.WriteLine(" -m:<Mailbox>      : The mailbox on which to operate")
            Console.WriteLine(" -po:<Postoffice>  : The postoffice to which the mailbox belongs")
            Console.WriteLine(" -i                : Creates or updates the mailbox search index (optional)")
            Console.WriteLine(" -r                : Re-creates the mailbox search index")
            Console.WriteLine("                     (optional; ignored if -i is not specified)")
            Console.WriteLine(" -v                : Verfies the mailbox search index")
            Console.WriteLine("                     (optional; ignored if -i is not specified or -r is)")
            Console.WriteLine(" -o                : Optimises the mailbox search index")
            Console.WriteLine("                     (optional; ignored if -i is not specified)")
            Console.WriteLine(" -s:<SearchText>   : A string for which to search in the mailbox (optional)")
            Console.WriteLine(" -f:<SearchFields> : The fields in which to search (separate multiple fields")
            Console.WriteLine("                     with commas); see below for valid fields")
            Console.WriteLine("                     (optional; defaults to Body and Subject; ignored if -s is")
            Console.WriteLine("                     not specified)")
            Console.WriteLine(" -o:<SearchOrder>  : The order in which the results will be listed; see below")
            Console.WriteLine("                     for valid ordering values")
            Console.WriteLine("                     (optional; defaults to Relevance;")
            Console.WriteLine("                     ignored if -i is not specified)")
            Console.WriteLine(" -a:<SearchAfter>  : Restricts the search to results after a certain time")
            Console.WriteLine("                     (optional; accepts strings which can be parsed by the")
            Console.WriteLine("                     DateTime class; ignored if -i is not specified)")
            Console.WriteLine(" -b:<SearchBefore> : Restricts the search to results before a certain time")
            Console.WriteLine("                     (optional; accepts strings which can be parsed by the")
            Console.WriteLine("                     DateTime class; ignored if -i is not specified)")
            Console.WriteLine("Note that at least one of -i and -s must be specified, and that both may be, in")
            Console.WriteLine("which case the mailbox will be indexed first, and then searched.")
            Console.WriteLine()
            Console.WriteLine("Valid field values for the -f argument are:")
            Console.WriteLine(" Body             : Message body (default)")
            Console.WriteLine(" Subject          : Message subject")
            Console.WriteLine(" From             : Message sender")
            Console.WriteLine(" To               : Message recipients")
            Console.WriteLine(" Received         : Received date")
            Console.WriteLine(" AttachmentNames  : Attachment file names")
            Console.WriteLine()
            Console.WriteLine("Valid ordering values for the -o argument are:")
            Console.WriteLine(" Relevance : Sort by relevance, most relevant first (default)")
            Console.WriteLine(" Date      : Sort by date, most recent first")
            Console.WriteLine()
            Console.WriteLine("Example usage - recreate an optimised index, and perform a search in the")
            Console.WriteLine("message bodies and subjects, restricting and sorting by date:")
            Console.WriteLine()
            Console.WriteLine("{0} -m:jsmith -po:ExampleOffice -i -r -o", parser.CommandInvoked)
            Console.WriteLine("    ""-s:viagra"" -f:Body,Subject -o:Date -a:2013-01-01 -b:2014-01-01")
            Return
        End If

        ' The mailbox directory is resolved from the postoffice and mailbox names. Its existence
        ' is checked before either phase, so a misspelt name produces one message instead of two
        ' phase errors.
        Dim mailboxDirectory As DirectoryInfo = MailEnableConfiguration.GetMailboxDirectory(postoffice, mailbox)

        If (Not (mailboxDirectory.Exists())) Then
            Console.WriteLine("Mailbox does not exist.")
            Return
        End If

        ' A single stopwatch serves both phases. Reset is called before each Start so the search
        ' time does not include the indexing time.
        Dim watch As Stopwatch = New Stopwatch()

        If (index) Then
            Try
                Dim description As String = String.Empty
                ' Recreate takes precedence over verify, and plain update is the fallback.
                ' Optimising is a separate flag combined with whichever was chosen. For example,
                ' -i -v -o gives VerifyIndex Or OptimiseIndex and the description "verifying and
                ' optimising".
                Dim options As IndexingOptions = IndexingOptions.UpdateIndex
                If (recreate) Then
                    description = "re-creating"
                    options = IndexingOptions.RecreateIndex
                ElseIf (verify) Then
                    description = "verifying"
                    options = IndexingOptions.VerifyIndex
                Else
                    description = "updating"
                    options = IndexingOptions.UpdateIndex
                End If

                If (optimise) Then
                    description += " and optimising"
                    options = options Or IndexingOptions.OptimiseIndex
                End If

                Console.WriteLine("Indexing {0}@{1} ({2})...", mailbox, postoffice, description)
                watch.Reset()
                watch.Start()

                MailboxSearch.UpdateSearchIndex(postoffice, mailbox, options)

                watch.Stop()
                Console.WriteLine("Indexing complete ({0:F2}s)", watch.Elapsed.TotalSeconds)
            Catch ex As Exception
                ' Only the message is printed, and execution continues, so a requested search
                ' still runs against whatever index exists.
                Console.WriteLine("Error: {0}", ex.Message)
            End Try
        End If

        If (Not String.IsNullOrEmpty(search)) Then
            Try
                ' Searching is attempted only on an indexed mailbox. Otherwise the user is shown a
                ' ready-made indexing command for the same mailbox.
                If (MailboxSearch.MailboxIsIndexedForSearching(postoffice, mailbox)) Then
                    ' Each half of this text is added only when its bound differs from its
                    ' sentinel, and " and " is added only when both are set. So -a alone gives
                    ' "after X", and -a with -b gives "after X and before Y".
                    Dim restrictions As String = String.Empty
                    If (DateTime.Compare(searchAfter, DateTime.MinValue) > 0) Then
                        restrictions += String.Format("after {0}", searchAfter.ToString)
                        If (DateTime.Compare(searchBefore, DateTime.MaxValue) < 0) Then
                            restrictions += " and "
                        End If
                    End If
                    If (DateTime.Compare(searchBefore, DateTime.MaxValue) < 0) Then
                        restrictions += String.Format("before {0}", searchBefore.ToString)
                    End If

                    If (Not String.IsNullOrEmpty(restrictions)) Then
                        ' The newline and indent put the date restrictions on their own line
                        ' beneath the "Searching ..." line, and nothing is added when no bounds
                        ' were given.
                        restrictions = vbCrLf + "  " + restrictions
                    End If

                    Console.WriteLine("Searching {0}@{1} for {2} in {3}{4}...", mailbox, postoffice, search, searchFields, restrictions)
                    watch.Reset()
                    watch.Start()

                    ' The fields are passed tab separated, so "Body,Subject" becomes
                    ' "Body<tab>Subject". Unset date bounds are passed as their MinValue and
                    ' MaxValue sentinels.
                    Dim results As List(Of MailboxItemId) = MailboxSearch.SearchMailbox(postoffice, mailbox, searchFields.Replace(",", vbTab), _
                        search, 1000, searchOrder, searchAfter, searchBefore, String.Empty)

                    watch.Stop()
                    Console.WriteLine("Searching complete ({0:F2}s)", watch.Elapsed.TotalSeconds)
                    ' Each match prints as folder path, backslash, item id, colon, received time,
                    ' with its subject on the next line.
                    For Each result As MailboxItemId In results
                        Console.WriteLine("{0}\{1} : {2}", result.FolderPathDisplay, result.ItemId, result.Received.ToString())
                        Console.WriteLine(result.Subject)
                    Next

                    ' The count is that of the returned list, so it matches the number of entries
                    ' printed above.
                    Console.WriteLine("{0} matches found", results.Count)
                Else
                    Console.WriteLine("Mailbox {0}@{1} cannot be searched, because it has not been indexed.", mailbox, postoffice)
                    Console.WriteLine("Please use the following command (or similar) to index this mailbox:")
                    Console.WriteLine("{0} -m:{1} -po:{2} -i -o", parser.CommandInvoked, mailbox, postoffice)
                End If
            Catch ex As Exception
                ' Search errors are reported the same way as indexing errors, and the method then
                ' ends normally.
                Console.WriteLine("Error: {0}", ex.Message)
            End Try
        End If
        
    End Sub

End Module
