' Stands in for the mail server's search result: one matching message, as read from the index.
Namespace MailEnable.MailboxSearching

    Public Class MailboxItemId
        ''' <summary>The mail folder relative to the mailbox, its parts joined by \, for example Inbox\Projects.</summary>
        Public Property FolderPathDisplay As String
        ''' <summary>The message's file name without its extension.</summary>
        Public Property ItemId As String
        Public Property Received As DateTime
        Public Property Subject As String
    End Class

End Namespace
