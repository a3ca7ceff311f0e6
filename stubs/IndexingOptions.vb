' Stands in for the mail server's indexing options.
Namespace MailEnable.MailboxSearching

    ''' <summary>One of the first three, optionally combined with OptimiseIndex by Or.</summary>
    <Flags>
    Public Enum IndexingOptions
        ''' <summary>Adds messages not yet indexed and removes entries whose message is gone.</summary>
        UpdateIndex = 1
        ''' <summary>Discards the index and indexes every message afresh.</summary>
        RecreateIndex = 2
        ''' <summary>As UpdateIndex, and indexes again each message whose file has changed.</summary>
        VerifyIndex = 4
        ''' <summary>Merges the index into one segment once the rest is done.</summary>
        OptimiseIndex = 8
    End Enum

End Namespace
