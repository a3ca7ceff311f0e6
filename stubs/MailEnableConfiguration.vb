' Stands in for the mail server's configuration: only where the postoffices' mailboxes are stored.
Imports System.IO

Namespace MailEnable

    Public Class MailEnableConfiguration

        ''' <summary>
        ''' The directory of a mailbox: root/postoffice/mailbox, where root is the environment variable
        ''' POSTOFFICES_PATH, or the folder Postoffices in the current directory where that is unset.
        ''' Each subfolder of it is a mail folder, and each *.eml file in one a message.
        ''' </summary>
        Public Shared Function GetMailboxDirectory(postoffice As String, mailbox As String) As DirectoryInfo
            Dim root As String = Environment.GetEnvironmentVariable("POSTOFFICES_PATH")
            If String.IsNullOrEmpty(root) Then
                root = Path.Combine(Directory.GetCurrentDirectory(), "Postoffices")
            End If
            Return New DirectoryInfo(Path.Combine(root, postoffice, mailbox))
        End Function

    End Class

End Namespace
