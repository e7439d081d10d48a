Option Strict On
Option Explicit On

''' <summary>
''' Exception for bad durations requested.
''' </summary>
''' <remarks></remarks> OBSOLETE but needs to exist for older data
<Serializable()> Public Class DurationException
    Inherits Exception
    ''' <summary>
    ''' The only constructor takes a message; the class stays for older data, so its name and
    ''' namespace must not change.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Exception for lack of audio
''' </summary>
''' <remarks></remarks> OBSOLETE but needs to exist for older data
<Serializable()> Public Class NoAudioException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
