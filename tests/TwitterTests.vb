Imports System.IO
Imports Newtonsoft.Json
Imports Xunit

Public Class TwitterTests

    ' Runs MLTwitter.exe under mono with the timeline file given, and returns its exit code.
    Private Shared Function RunMLTwitter(arguments As String, timeline As String) As Integer
        ' The program's path is quoted so that a base folder with spaces stays one argument;
        ' UseShellExecute must be False for the environment variable below to reach the process.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MLTwitter.exe") & """ " & arguments) With {.UseShellExecute = False}
        psi.EnvironmentVariables("GALDELIO_TWITTER_TIMELINE") = timeline
        Using p = Process.Start(psi)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub MLTwitterWritesTheAccountsNewTweets()
        ' A fresh name for each run keeps this run's output file apart from files left by other
        ' runs.
        Dim timeline = ___BRGeneral.GetTempFilename("json"), name = "TwitterTest-" & Guid.NewGuid.ToString("N")
        File.WriteAllText(timeline, "[{""StatusID"":100,""ScreenName"":""a"",""CreatedAt"":""2024-05-01T10:00:00Z"",""FullText"":""seen""}," &
                                    "{""StatusID"":101,""ScreenName"":""A"",""CreatedAt"":""2024-05-01T11:00:00Z"",""FullText"":""new""}," &
                                    "{""StatusID"":7,""ScreenName"":""b"",""CreatedAt"":""2024-05-01T12:00:00Z"",""FullText"":""first""}," &
                                    "{""StatusID"":300,""ScreenName"":""c"",""CreatedAt"":""2024-05-01T13:00:00Z"",""FullText"":""other""}]")
        ' Only 101 and 7 are expected: 100 is not newer than the 100 given for a, 101's screen
        ' name A still counts as a's, 7 is newer than b's 0, and c is not listed.
        Assert.Equal(0, RunMLTwitter($"/TWA=a|100||b|0 /FN={name}", timeline))
        ' The program writes its result in the temp folder under the /FN name with a .tmp
        ' extension.
        Dim output = Path.Combine(Path.GetTempPath, name & ".tmp")
        Dim tweets = JsonConvert.DeserializeObject(Of List(Of MLTweet))(File.ReadAllText(output))
        Assert.Equal({"101 new", "7 first"}, tweets.Select(Function(t) $"{t.Id} {t.Text}"))
        ' The date is compared in UTC, so the test holds whatever time zone the deserialised value
        ' comes back in.
        Assert.Equal(New Date(2024, 5, 1, 11, 0, 0, DateTimeKind.Utc), tweets(0).DateTweeted.ToUniversalTime)
        File.Delete(timeline) : File.Delete(output)
    End Sub

    <Fact>
    Public Sub MLTwitterWithoutFileNameExits1()
        ' Without /FN the program is expected to end with exit code 1 rather than write anything.
        Assert.Equal(1, RunMLTwitter("/TWA=a|100", ""))
    End Sub

End Class
