''' <summary>
''' Reads /TWA= account entries and a /FN= file name from the command line, turns each well-formed
''' "name|sinceId" entry into a TwitterQuery, authenticates a TwitterHandler, and collects each
''' account's tweets newer than its id as MLTweet records. The records are serialised as JSON to a
''' .tmp file in the system temp folder, then old TwitterGrab-*.tmp files there are removed. Exit
''' codes are 1 for no file name, 2 for no accounts, 4 for failed authorisation, 0 for no tweets or
''' success, and an exception's HResult if writing fails.
''' </summary>
Module modMLTwitter
    Private Const TwitterConsumerKey As String = "YOUR_CONSUMER_KEY"
    Private Const TwitterConsumerKeySecret As String = "YOUR_CONSUMER_SECRET"

    Public Function Main() As Integer
        Dim arrTwitterAccounts() As String = {}
        Dim strFilename As String = String.Empty
        For Each item In My.Application.CommandLineArgs
            If (item.ToUpper.StartsWith("/TWA=")) Then
                ' Twitter account(s)
                arrTwitterAccounts = Split(item.Substring(item.IndexOf("=") + 1), "||")
            ElseIf (item.ToUpper.StartsWith("/FN=")) Then
                ' Filename to save the tweets to
                strFilename = item.Substring(item.IndexOf("=") + 1)
            End If
        Next
        InitDebug("", My.Application.CommandLineArgs.ToList)

        ' Check our arguments
        If (String.IsNullOrWhiteSpace(strFilename)) Then
            Append("No Filename was specified on the command line")
            Return 1
        End If
        Dim bHasTwitterAccounts As Boolean
        For Each strAccount In arrTwitterAccounts
            ' One non-blank entry is enough to pass this check, even if every entry is later
            ' dropped for bad format, which then ends in the no-tweets path.
            If (strAccount.Trim.Length <> 0) Then
                bHasTwitterAccounts = True
                Exit For
            End If
        Next
        If (Not bHasTwitterAccounts) Then
            Append("No Twitter accounts from which to grab were specified")
            Return 2
        End If

        ' Go get our data
        Dim TwitterQueries As New List(Of TwitterQuery)
        For Each strAccount In arrTwitterAccounts
            Dim arrParts() As String = Split(strAccount, "|")
            ' Only entries with exactly one "|" and a non-empty name are kept; with
            ' "/TWA=acct1|100.7||acct2|x||acct3", acct1 gets 100, acct2 gets 1 because "x" fails
            ' to parse, and acct3 is skipped.
            If (arrParts.GetUpperBound(0) = 1 AndAlso (Not String.IsNullOrEmpty(arrParts(0)))) Then
                Dim since As Decimal
                If (Not Decimal.TryParse(arrParts(1), since)) Then
                    since = 1
                End If
                TwitterQueries.Add(
                    New TwitterQuery With {.Username = arrParts(0), .GetSinceTweetId = Decimal.Floor(since)
                    })
            End If
        Next
        ' Make a 'safe' filename
        strFilename = IO.Path.GetTempPath & strFilename & ".tmp"
        ' With /FN=out the path becomes the temp folder plus "out.tmp"; only names starting with
        ' "TwitterGrab-" match the later cleanup pattern.
        Append($"Filename is {strFilename}")
        Dim twitter As New TwitterHandler()
        twitter.ConsumerKey = TwitterConsumerKey
        twitter.ConsumerSecret = TwitterConsumerKeySecret
        If (Not twitter.AuthenticateApplicationAsync(True).GetAwaiter.GetResult) Then
            Append("Failed to authorise with Twitter.")
            Return 4
        End If
        Dim lstMLTweets As New List(Of MLTweet)
        For Each query As TwitterQuery In TwitterQueries
            ' Ids of zero or below, such as a parsed "-5", are raised to 1 before the query is
            ' sent.
            If (query.GetSinceTweetId <= 0) Then
                query.GetSinceTweetId = 1
            End If
            Append($"Checking for {query.Username}")
            Dim statuses = twitter.GetLatestTweetsSinceIdAsync(query.Username, query.GetSinceTweetId, True).Result
            If (statuses IsNot Nothing) Then
                For Each tweet In statuses
                    Dim tmpMlTweet As New MLTweet
                    tmpMlTweet.Id = tweet.StatusID
                    tmpMlTweet.Username = tweet.ScreenName
                    ' CreatedAt is labelled as UTC without converting its value.
                    tmpMlTweet.DateTweeted = DateTime.SpecifyKind(tweet.CreatedAt, DateTimeKind.Utc)
                    tmpMlTweet.Text = tweet.FullText
                    lstMLTweets.Add(tmpMlTweet)
                Next
            End If
        Next
        ' Returning here also skips writing the file and the temp cleanup.
        If (lstMLTweets.Count = 0) Then
            Append("No Tweets were found")
            Return 0
        End If

        For Each tweet In lstMLTweets
            Append($"{tweet.Username}:{tweet.Text}")
        Next
        Dim serialiser As New Newtonsoft.Json.JsonSerializer
        Dim ret As Integer
        ' The JSON is built in memory first, so the file is only written once serialisation has
        ' succeeded.
        Using jstw As New IO.StringWriter
            Try
                Append("Serialising Tweets...")
                serialiser.Serialize(jstw, lstMLTweets)
                Append($"Writing serialised Tweets to {strFilename}")
                IO.File.WriteAllText(strFilename, jstw.ToString)
                ret = 0
            Catch ex As Exception
                AppendException(DebugMode.Normal, ex)
                ' The exit code becomes the exception's HResult, which is non-zero.
                ret = ex.HResult
            End Try
        End Using

        ' Cleanup any leftover tweet files that might be kicking around
        CleanupOldTmpFiles()

        Append($"Application closing. Return value {ret}")
        Return ret
    End Function

    Private Sub CleanupOldTmpFiles()
        ' Only the top level of the temp folder is searched.
        Dim tmpFiles = My.Computer.FileSystem.GetFiles(IO.Path.GetTempPath, FileIO.SearchOption.SearchTopLevelOnly, "TwitterGrab-*.tmp")
        Dim filesToDelete As New List(Of String)
        For Each tmpFile In tmpFiles
            Try
                Dim fi = My.Computer.FileSystem.GetFileInfo(tmpFile)
                ' Age is measured from the last write time in UTC, so a file written 25 hours ago
                ' is deleted and one written 23 hours ago is kept.
                If (Now.ToUniversalTime - fi.LastWriteTimeUtc > TimeSpan.FromDays(1)) Then
                    ' Delete anything that is over a day old
                    filesToDelete.Add(tmpFile)
                End If
            Catch getEx As Exception
                ' ignore this error. Not important
            End Try
        Next
        ' Delete the files. Go backwards so we don't have incrementing values affected by the deletion of files
        For i = filesToDelete.Count - 1 To 0 Step -1
            ' A file that can't be deleted is skipped so the remaining ones are still attempted.
            Try
                My.Computer.FileSystem.DeleteFile(filesToDelete(i))
            Catch delEx As Exception
                ' ignore this error. Not important
            End Try
        Next
    End Sub

End Module
