' Stands in for the mail server's mailbox search library: a working replacement of the members that
' the program calls. Each mailbox's index is a Lucene.Net index in its folder SearchIndex, and the
' messages are read with MimeKit.
Imports System.IO
Imports log4net
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Documents
Imports Lucene.Net.Index
Imports Lucene.Net.QueryParsers.Classic
Imports Lucene.Net.Search
Imports Lucene.Net.Util
Imports MimeKit
Imports FSDirectory = Lucene.Net.Store.FSDirectory

Namespace MailEnable.MailboxSearching

    Public Module MailboxSearch

        Private Const IndexFolderName As String = "SearchIndex"
        Private Const MatchVersion As LuceneVersion = LuceneVersion.LUCENE_48

        ' Stored fields of an entry. The key is the folder path and item id joined by \; the stamp is
        ' the message file's last-write time and length, which verifying compares.
        Private Const KeyField As String = "Key"
        Private Const FolderField As String = "FolderPathDisplay"
        Private Const ItemIdField As String = "ItemId"
        Private Const StampField As String = "Stamp"
        ' Received ticks, indexed as a number so that searches can be bounded and sorted by it.
        Private Const ReceivedTicksField As String = "ReceivedTicks"

        ' The fields that can be searched, as the program's usage text names them.
        Private ReadOnly SearchFields As String() = {"Body", "Subject", "From", "To", "Received", "AttachmentNames"}

        Private ReadOnly Log As ILog = LogManager.GetLogger(GetType(MailboxSearch))

        Private Function IndexPath(postoffice As String, mailbox As String) As String
            Return Path.Combine(MailEnableConfiguration.GetMailboxDirectory(postoffice, mailbox).FullName, IndexFolderName)
        End Function

        Public Function MailboxIsIndexedForSearching(postoffice As String, mailbox As String) As Boolean
            Dim location As String = IndexPath(postoffice, mailbox)
            If Not Directory.Exists(location) Then Return False
            Using index = FSDirectory.Open(location)
                Return DirectoryReader.IndexExists(index)
            End Using
        End Function

        Public Sub UpdateSearchIndex(postoffice As String, mailbox As String, options As IndexingOptions)
            Dim mailboxDirectory As DirectoryInfo = MailEnableConfiguration.GetMailboxDirectory(postoffice, mailbox)
            Dim verify As Boolean = options.HasFlag(IndexingOptions.VerifyIndex)
            Dim added, updated, removed As Integer
            Dim config As New IndexWriterConfig(MatchVersion, New StandardAnalyzer(MatchVersion)) With {
                .OpenMode = If(options.HasFlag(IndexingOptions.RecreateIndex), OpenMode.CREATE, OpenMode.CREATE_OR_APPEND)}

            Using index = FSDirectory.Open(IndexPath(postoffice, mailbox)), writer As New IndexWriter(index, config)
                ' The entries already indexed, by key; none when re-creating.
                Dim entries As New Dictionary(Of String, Document)()
                Using reader As DirectoryReader = DirectoryReader.Open(writer, True)
                    Dim live As IBits = MultiFields.GetLiveDocs(reader)
                    For docId As Integer = 0 To reader.MaxDoc - 1
                        If live Is Nothing OrElse live.Get(docId) Then
                            Dim entry As Document = reader.Document(docId)
                            entries(entry.Get(KeyField)) = entry
                        End If
                    Next
                End Using

                For Each folder As DirectoryInfo In mailboxDirectory.EnumerateDirectories("*", SearchOption.AllDirectories)
                    Dim folderPath As String = Path.GetRelativePath(mailboxDirectory.FullName, folder.FullName).Replace(Path.DirectorySeparatorChar, "\"c)
                    If folderPath = IndexFolderName Then Continue For
                    For Each file As FileInfo In folder.EnumerateFiles("*.eml")
                        Dim itemId As String = Path.GetFileNameWithoutExtension(file.Name)
                        Dim key As String = folderPath & "\" & itemId
                        Dim entry As Document = Nothing
                        If Not entries.Remove(key, entry) Then
                            writer.AddDocument(ReadMessage(file, key, folderPath, itemId))
                            added += 1
                        ElseIf verify AndAlso entry.Get(StampField) <> Stamp(file) Then
                            writer.UpdateDocument(New Term(KeyField, key), ReadMessage(file, key, folderPath, itemId))
                            updated += 1
                        End If
                    Next
                Next

                ' What is left has no message file any more.
                For Each key As String In entries.Keys
                    writer.DeleteDocuments(New Term(KeyField, key))
                    removed += 1
                Next

                If options.HasFlag(IndexingOptions.OptimiseIndex) Then writer.ForceMerge(1)
                writer.Commit()
            End Using
            Log.InfoFormat("{0}@{1}: {2} added, {3} updated, {4} removed", mailbox, postoffice, added, updated, removed)
        End Sub

        Private Function Stamp(file As FileInfo) As String
            Return file.LastWriteTimeUtc.Ticks & ":" & file.Length
        End Function

        Private Function ReadMessage(file As FileInfo, key As String, folderPath As String, itemId As String) As Document
            Dim message As MimeMessage = MimeMessage.Load(file.FullName)
            Dim received As DateTime = If(message.Headers.Contains(HeaderId.Date), message.Date.LocalDateTime, file.LastWriteTime)
            Dim attachmentNames As IEnumerable(Of String) = message.Attachments.OfType(Of MimePart)().Select(Function(part) part.FileName)
            Return New Document() From {
                New StringField(KeyField, key, Field.Store.YES),
                New StoredField(FolderField, folderPath),
                New StoredField(ItemIdField, itemId),
                New StoredField(StampField, Stamp(file)),
                New Int64Field(ReceivedTicksField, received.Ticks, Field.Store.YES),
                New TextField("Subject", If(message.Subject, String.Empty), Field.Store.YES),
                New TextField("Body", If(message.TextBody, If(message.HtmlBody, String.Empty)), Field.Store.NO),
                New TextField("From", message.From.ToString(), Field.Store.NO),
                New TextField("To", message.To.ToString(), Field.Store.NO),
                New TextField("Received", received.ToString("yyyy-MM-dd"), Field.Store.NO),
                New TextField("AttachmentNames", String.Join(" ", attachmentNames), Field.Store.NO)}
        End Function

        ''' <param name="fields">Field names joined by tabs, in any case.</param>
        ''' <param name="order">Relevance (also when empty) or Date, in any case.</param>
        ''' <param name="after">Only messages received after it; DateTime.MinValue means no bound.</param>
        ''' <param name="before">Only messages received before it; DateTime.MaxValue means no bound.</param>
        ''' <param name="folder">Empty, for the whole mailbox: the program passes nothing else.</param>
        Public Function SearchMailbox(postoffice As String, mailbox As String, fields As String, searchText As String,
                                      maxResults As Integer, order As String, after As DateTime, before As DateTime,
                                      folder As String) As List(Of MailboxItemId)
            Dim names As String() = fields.Split(vbTab).Select(AddressOf FieldName).ToArray()
            Dim sort As Sort
            If String.IsNullOrEmpty(order) OrElse order.Equals("Relevance", StringComparison.OrdinalIgnoreCase) Then
                sort = Sort.RELEVANCE
            ElseIf order.Equals("Date", StringComparison.OrdinalIgnoreCase) Then
                sort = New Sort(New SortField(ReceivedTicksField, SortFieldType.INT64, True))
            Else
                Throw New ArgumentException("Unknown search order: " & order)
            End If

            Dim parser As New MultiFieldQueryParser(MatchVersion, names, New StandardAnalyzer(MatchVersion)) With {
                .DefaultOperator = [Operator].AND}
            Dim query As New BooleanQuery() From {
                {parser.Parse(searchText), Occur.MUST},
                {NumericRangeQuery.NewInt64Range(ReceivedTicksField, after.Ticks, before.Ticks, False, False), Occur.MUST}}

            Dim results As New List(Of MailboxItemId)()
            Using index = FSDirectory.Open(IndexPath(postoffice, mailbox)), reader As DirectoryReader = DirectoryReader.Open(index)
                Dim searcher As New IndexSearcher(reader)
                For Each hit As ScoreDoc In searcher.Search(query, maxResults, sort).ScoreDocs
                    Dim entry As Document = searcher.Doc(hit.Doc)
                    results.Add(New MailboxItemId With {
                        .FolderPathDisplay = entry.Get(FolderField),
                        .ItemId = entry.Get(ItemIdField),
                        .Received = New DateTime(entry.GetField(ReceivedTicksField).GetInt64Value().Value),
                        .Subject = entry.Get("Subject")})
                Next
            End Using
            Return results
        End Function

        Private Function FieldName(name As String) As String
            Dim known As String = SearchFields.FirstOrDefault(Function(field) field.Equals(name, StringComparison.OrdinalIgnoreCase))
            If known Is Nothing Then Throw New ArgumentException("Unknown search field: " & name)
            Return known
        End Function

    End Module

End Namespace
