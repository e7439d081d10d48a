' Stands in for PIEHidDotNet.PIEDevice, the HID library of the X-keys keyboards. One in-memory X-keys unit is
' attached; its 16 keys hold their state (Keys) and its input report carries them in bytes 3 and 4.
' WriteData and ReadData answer 0 when done, NotOpen before SetupInterface and WrongLength for a short buffer.

Namespace PIEHidDotNet

    Public Class PIEDevice

        Public Const NotOpen As Integer = 1
        Public Const WrongLength As Integer = 2

        Private Shared ReadOnly mAttached As New List(Of PIEDevice) From {New PIEDevice(1, 12, 36, 36)}

        Private ReadOnly mLock As New Object
        Private mIsOpen As Boolean
        Private mKeys As Integer

        Public Sub New(pid As Integer, hidUsagePage As Integer, writeLength As Integer, readLength As Integer)
            Me.Pid = pid
            Me.HidUsagePage = hidUsagePage
            Me.WriteLength = writeLength
            Me.ReadLength = readLength
        End Sub

        ''' <summary>
        ''' The units attached to this computer.
        ''' </summary>
        Public Shared Function EnumeratePIE() As List(Of PIEDevice)
            Return mAttached.ToList
        End Function

        Public ReadOnly Property Pid As Integer
        Public ReadOnly Property HidUsagePage As Integer
        Public ReadOnly Property WriteLength As Integer
        Public ReadOnly Property ReadLength As Integer

        ''' <summary>
        ''' The keys that are down, key 1 in bit 0.
        ''' </summary>
        Public Property Keys As Integer
            Get
                SyncLock mLock
                    Return mKeys
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock mLock
                    mKeys = value And &HFFFF
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Opens the unit for reading and writing reports; the in-memory unit has one way of reading, whatever the flag.
        ''' </summary>
        Public Sub SetupInterface(useCallback As Boolean)
            SyncLock mLock
                mIsOpen = True
            End SyncLock
        End Sub

        Public Sub CloseInterface()
            SyncLock mLock
                mIsOpen = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes an output report (the command in byte 1).
        ''' </summary>
        Public Function WriteData(data As Byte()) As Integer
            SyncLock mLock
                If Not mIsOpen Then Return NotOpen
                If data Is Nothing OrElse data.Length < WriteLength Then Return WrongLength
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Fills the buffer with the unit's input report.
        ''' </summary>
        Public Function ReadData(ByRef data As Byte()) As Integer
            SyncLock mLock
                If Not mIsOpen Then Return NotOpen
                If data Is Nothing OrElse data.Length < ReadLength Then Return WrongLength
                Array.Clear(data, 0, data.Length)
                data(3) = CByte(mKeys And &HFF)
                data(4) = CByte(mKeys >> 8)
                Return 0
            End SyncLock
        End Function

    End Class

End Namespace
