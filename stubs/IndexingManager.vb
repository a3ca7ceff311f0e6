' Stands in for the mail server's background indexing service, which is not rebuilt here: it
' configures logging and starts nothing.
Imports System.IO
Imports System.Reflection
Imports log4net
Imports log4net.Config

Namespace MailEnable.MailboxSearching

    Public Class IndexingManager

        ''' <summary>Configures log4net from the given XML file; Nothing leaves the configuration as it is.</summary>
        Public Shared Sub InitialiseLogging(configFile As String)
            If configFile IsNot Nothing Then
                XmlConfigurator.Configure(LogManager.GetRepository(Assembly.GetCallingAssembly()), New FileInfo(configFile))
            End If
        End Sub

        ''' <summary>The service would start its indexing thread here; this one starts none, so the program ends when Main returns.</summary>
        Public Sub StartProcessing(background As Boolean)
        End Sub

    End Class

End Namespace
