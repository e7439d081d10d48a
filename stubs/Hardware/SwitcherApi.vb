' Stands in for SwitcherApi, the library of the USB relay switcher. One in-memory eight-relay switcher per
' process: it opens under the serial number asked for, and its relays keep their state while it is closed.

Public NotInheritable Class SwitcherApi

    ''' <summary>
    ''' The switcher types; the value is the number of relays.
    ''' </summary>
    Public Enum SwitcherType
        Channelx8 = 8
    End Enum

    Public Class SwitcherDevice

        Public Sub New(handle As Integer, serialNumber As String)
            Me.Handle = handle
            Me.SerialNumber = serialNumber
        End Sub

        Public ReadOnly Property Handle As Integer
        Public ReadOnly Property SerialNumber As String

    End Class

    Private Shared ReadOnly mRelays As New List(Of Boolean)(New Boolean(SwitcherType.Channelx8 - 1) {})
    Private Shared mLastHandle As Integer
    Private Shared mDevice As SwitcherDevice

    ''' <summary>
    ''' The open switcher, or Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Device As SwitcherDevice
        Get
            Return mDevice
        End Get
    End Property

    ''' <summary>
    ''' Opens the switcher with that serial number; False when none is given.
    ''' </summary>
    Public Shared Function OpenDevice(serialNumber As String) As Boolean
        If String.IsNullOrWhiteSpace(serialNumber) Then Return False
        SyncLock mRelays
            mLastHandle += 1
            mDevice = New SwitcherDevice(mLastHandle, serialNumber)
        End SyncLock
        Return True
    End Function

    Public Shared Sub CloseDevice()
        SyncLock mRelays
            mDevice = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' The relays' states, relay 1 first; True for an open (energised) relay.
    ''' </summary>
    Public Shared Function GetRelaysStatus() As List(Of Boolean)
        SyncLock mRelays
            CheckOpen()
            Return mRelays.ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens relay n (1 based).
    ''' </summary>
    Public Shared Sub OpenRelay(relay As Integer)
        SetRelay(relay, True)
    End Sub

    ''' <summary>
    ''' Closes relay n (1 based).
    ''' </summary>
    Public Shared Sub CloseRelay(relay As Integer)
        SetRelay(relay, False)
    End Sub

    Private Shared Sub SetRelay(relay As Integer, open As Boolean)
        SyncLock mRelays
            CheckOpen()
            mRelays(relay - 1) = open
        End SyncLock
    End Sub

    Private Shared Sub CheckOpen()
        If mDevice Is Nothing Then Throw New InvalidOperationException("No switcher is open.")
    End Sub

End Class
