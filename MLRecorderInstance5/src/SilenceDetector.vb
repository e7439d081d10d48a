Imports System.Drawing

''' <summary>
''' Watches the levels (0 to 1) that the recorder reads three times a second. Silence starts when the chosen
''' channels (1 left, 2 right, 3 both) stay below the threshold for the start trigger, and stops when they
''' stay above it for the end trigger. The events carry local times; StartImage and EndImage show the levels
''' of the minute before each event.
''' </summary>
Public Class SilenceDetector
    Implements IDisposable

    Public Class SilenceEventArgs
        Inherits EventArgs
        Public Property SilenceStartTime As Date
        Public Property SilenceEndTime As Date
    End Class

    Public Event SilenceStarted(sender As Object, e As SilenceEventArgs)
    Public Event SilenceStopped(sender As Object, e As SilenceEventArgs)

    Public ReadOnly Property StartImage As Image
    Public ReadOnly Property EndImage As Image

    Private ReadOnly mThreshold As Single
    Private ReadOnly mStartTrigger As TimeSpan
    Private ReadOnly mEndTrigger As TimeSpan
    Private ReadOnly mChannels As Integer
    ''' <summary>
    ''' The readings of the last minute as (UTC time, left, right), kept by SetPeakValues and drawn
    ''' by DrawLevels; both use them under the lock on this list.
    ''' </summary>
    Private ReadOnly mLevels As New List(Of Tuple(Of Date, Single, Single))
    ''' <summary>
    ''' The time of the first reading of the current quiet run and of the current loud run; each is
    ''' cleared as soon as a reading of the other kind comes.
    ''' </summary>
    Private mQuietSince As Date?, mLoudSince As Date?
    ''' <summary>
    ''' Has a value only between SilenceStarted and SilenceStopped, and holds the UTC time the
    ''' silence began.
    ''' </summary>
    Private mSilenceStart As Date?

    Public Sub New(thresholdPercent As Integer, startTriggerSec As Integer, endTriggerSec As Integer, channels As Integer)
        ' A percent becomes a level on the 0 to 1 scale, so 5 gives 0.05.
        mThreshold = thresholdPercent / 100.0F
        mStartTrigger = TimeSpan.FromSeconds(startTriggerSec)
        mEndTrigger = TimeSpan.FromSeconds(endTriggerSec)
        mChannels = channels
    End Sub

    Public Sub SetPeakValues(left As Single, right As Single, timeUtc As Date)
        Dim started, stopped As SilenceEventArgs
        SyncLock mLevels
            mLevels.Add(Tuple.Create(timeUtc, left, right))
            ' Readings more than a minute older than this one are dropped, so the images show at
            ' most the last minute.
            mLevels.RemoveAll(Function(l) l.Item1 < timeUtc.AddMinutes(-1))

            ' Channels 1 ignores the right level and 2 ignores the left; any other value needs
            ' both below the threshold. With channels 1, threshold 0.05, left 0.02 and right 0.9,
            ' the reading counts as quiet.
            Dim quiet = (mChannels = 2 OrElse left < mThreshold) AndAlso (mChannels = 1 OrElse right < mThreshold)
            If quiet Then
                mLoudSince = Nothing
                If Not mQuietSince.HasValue Then mQuietSince = timeUtc
                ' The silence is dated from the first quiet reading, not from when the trigger is
                ' met. With a 10 s start trigger and quiet from 12:00:00, the reading at 12:00:10
                ' raises SilenceStarted with 12:00:00.
                If Not mSilenceStart.HasValue AndAlso timeUtc - mQuietSince.Value >= mStartTrigger Then
                    mSilenceStart = mQuietSince
                    _StartImage = DrawLevels()
                    started = New SilenceEventArgs With {.SilenceStartTime = mSilenceStart.Value.ToLocalTime}
                End If
            Else
                mQuietSince = Nothing
                If Not mLoudSince.HasValue Then mLoudSince = timeUtc
                ' The end time is the first loud reading of the run, not the reading that meets
                ' the end trigger.
                If mSilenceStart.HasValue AndAlso timeUtc - mLoudSince.Value >= mEndTrigger Then
                    _EndImage = DrawLevels()
                    stopped = New SilenceEventArgs With {.SilenceStartTime = mSilenceStart.Value.ToLocalTime, .SilenceEndTime = mLoudSince.Value.ToLocalTime}
                    mSilenceStart = Nothing
                End If
            End If
        End SyncLock
        ' The events are raised after the lock is released, so handlers do not run while it is
        ' held.
        If started IsNot Nothing Then RaiseEvent SilenceStarted(Me, started)
        If stopped IsNot Nothing Then RaiseEvent SilenceStopped(Me, stopped)
    End Sub

    ''' <summary>
    ''' The last minute's levels, left in green and right in blue, with the threshold in red.
    ''' </summary>
    Private Function DrawLevels() As Image
        Const Width As Integer = 600, Height As Integer = 120
        Dim image As New Bitmap(Width, Height)
        ' The x positions count back from the newest reading: 60 seconds across 600 pixels is 10
        ' pixels a second, so a reading 30 s older than the newest sits at x = 300.
        Dim newest = mLevels.Last.Item1
        Using g = Graphics.FromImage(image)
            g.Clear(Color.White)
            ' A level of 0 is at the bottom and 1 is at the top, so a threshold of 0.05 is drawn
            ' at y = 114.
            g.DrawLine(Pens.Red, 0, Height * (1 - mThreshold), Width, Height * (1 - mThreshold))
            ' Each segment joins a reading to the one before it, so with a single reading only the
            ' threshold line is drawn.
            For i = 1 To mLevels.Count - 1
                Dim x0 = Width - CSng((newest - mLevels(i - 1).Item1).TotalSeconds * Width / 60)
                Dim x1 = Width - CSng((newest - mLevels(i).Item1).TotalSeconds * Width / 60)
                g.DrawLine(Pens.Green, x0, Height * (1 - mLevels(i - 1).Item2), x1, Height * (1 - mLevels(i).Item2))
                g.DrawLine(Pens.Blue, x0, Height * (1 - mLevels(i - 1).Item3), x1, Height * (1 - mLevels(i).Item3))
            Next
        End Using
        Return image
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _StartImage?.Dispose()
        _EndImage?.Dispose()
    End Sub

End Class
