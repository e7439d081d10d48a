' Stands in for TwitterHandler, the client of the Twitter web API that MLTwitter fetches tweets with; the API
' cannot be reached here. The statuses come from a local JSON timeline file named by the environment
' variable GALDELIO_TWITTER_TIMELINE: an array of {"StatusID", "ScreenName", "CreatedAt", "FullText"}.
' A query answers the statuses of one screen name (any case) with a StatusID above the since-id.

Imports System.IO
Imports Newtonsoft.Json

Public Class TwitterStatus
    Public Property StatusID As ULong
    Public Property ScreenName As String
    Public Property CreatedAt As Date
    Public Property FullText As String
End Class

Public Class TwitterHandler

    ''' <summary>
    ''' The environment variable that names the timeline file.
    ''' </summary>
    Private Const TimelineVariable As String = "GALDELIO_TWITTER_TIMELINE"

    Public Property ConsumerKey As String
    Public Property ConsumerSecret As String

    Private ReadOnly Property TimelineFile As String
        Get
            Return Environment.GetEnvironmentVariable(TimelineVariable)
        End Get
    End Property

    ''' <summary>
    ''' Application-only sign-in: it succeeds when both consumer keys are given and the timeline file
    ''' (the service) is there. The keys cannot be checked here.
    ''' </summary>
    Public Function AuthenticateApplicationAsync(forceNew As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() Not String.IsNullOrWhiteSpace(ConsumerKey) AndAlso Not String.IsNullOrWhiteSpace(ConsumerSecret) AndAlso
                                   Not String.IsNullOrWhiteSpace(TimelineFile) AndAlso File.Exists(TimelineFile))
    End Function

    ''' <summary>
    ''' The statuses of screenName newer than sinceId, read from the timeline file. The file holds whole
    ''' texts, so they come whole whatever extendedText asks.
    ''' </summary>
    Public Function GetLatestTweetsSinceIdAsync(screenName As String, sinceId As Decimal, extendedText As Boolean) As Task(Of IEnumerable(Of TwitterStatus))
        Return Task.Run(Function()
                            Dim timeline = JsonConvert.DeserializeObject(Of List(Of TwitterStatus))(File.ReadAllText(TimelineFile))
                            Return timeline.Where(Function(s) String.Equals(s.ScreenName, screenName, StringComparison.OrdinalIgnoreCase) AndAlso s.StatusID > sinceId)
                        End Function)
    End Function

End Class
