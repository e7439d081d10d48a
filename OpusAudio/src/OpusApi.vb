Imports System.IO
Imports Concentus.Oggfile

''' <summary>
''' Reads the header, length and bit rate of Ogg Opus files. Each caller works through a handle from
''' CreateApi, which OpenFile fills and CloseFile empties; DestroyApi frees it.
''' </summary>
Public Class OpusApi

  Public Enum OpusErrorCodeEnum
    Success = 0
    ErrOK = Success
    InvalidHandle = 1
    FileNotOpen = 2
    OpenFailed = 3
  End Enum

  Private Class OpusFileInfo
    Public ChannelCount As Integer
    Public SampleCount As Long
    Public PacketBytes As Long
  End Class

  Private Shared ReadOnly mInstances As New Dictionary(Of Integer, OpusFileInfo)
  Private Shared mLastHandle As Integer

  ''' <returns>A handle, 1 or more.</returns>
  Public Shared Function CreateApi() As Integer
    SyncLock mInstances
      mLastHandle += 1
      mInstances.Add(mLastHandle, Nothing)
      Return mLastHandle
    End SyncLock
  End Function

  ''' <summary>
  ''' Reads the OpusHead and runs through the pages to the last granule position.
  ''' </summary>
  Public Shared Function OpenFile(api As Integer, path As String) As OpusErrorCodeEnum
    If Not HasHandle(api) Then Return OpusErrorCodeEnum.InvalidHandle
    Dim info As New OpusFileInfo
    Try
      Using input As New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim reader As New OpusOggReadStream(Nothing, input)
        info.ChannelCount = reader.ChannelCount
        Do
          Dim packet = reader.ReadNextPacket()
          If packet Is Nothing Then Exit Do
          info.PacketBytes += packet.Length
        Loop
        info.SampleCount = Math.Max(0, reader.GranulePosition - reader.PreSkip)
      End Using
    Catch ex As Exception
      ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
      Return OpusErrorCodeEnum.OpenFailed
    End Try
    SyncLock mInstances
      mInstances(api) = info
    End SyncLock
    Return OpusErrorCodeEnum.Success
  End Function

  Public Shared Function GetHeader(api As Integer, ByRef header As OpusApiHeader) As OpusErrorCodeEnum
    Dim info As OpusFileInfo = Nothing
    Dim result = GetInfo(api, info)
    If result = OpusErrorCodeEnum.Success Then header = New OpusApiHeader With {.ChannelCount = info.ChannelCount}
    Return result
  End Function

  ''' <summary>
  ''' The average bit rate of the audio packets in kbit/s.
  ''' </summary>
  Public Shared Function GetBitRate(api As Integer, ByRef bitRate As Integer) As OpusErrorCodeEnum
    Dim info As OpusFileInfo = Nothing
    Dim result = GetInfo(api, info)
    If result = OpusErrorCodeEnum.Success AndAlso info.SampleCount > 0 Then
      bitRate = CInt(info.PacketBytes * 8 / (info.SampleCount / 48000) / 1000)
    End If
    Return result
  End Function

  ''' <summary>
  ''' The number of samples per channel at 48 kHz, without the pre-skip.
  ''' </summary>
  Public Shared Function GetSampleCount(api As Integer, ByRef sampleCount As Long) As OpusErrorCodeEnum
    Dim info As OpusFileInfo = Nothing
    Dim result = GetInfo(api, info)
    If result = OpusErrorCodeEnum.Success Then sampleCount = info.SampleCount
    Return result
  End Function

  Public Shared Sub CloseFile(api As Integer)
    SyncLock mInstances
      If mInstances.ContainsKey(api) Then mInstances(api) = Nothing
    End SyncLock
  End Sub

  Public Shared Sub DestroyApi(api As Integer)
    SyncLock mInstances
      mInstances.Remove(api)
    End SyncLock
  End Sub

  Private Shared Function HasHandle(api As Integer) As Boolean
    SyncLock mInstances
      Return mInstances.ContainsKey(api)
    End SyncLock
  End Function

  Private Shared Function GetInfo(api As Integer, ByRef info As OpusFileInfo) As OpusErrorCodeEnum
    SyncLock mInstances
      If Not mInstances.TryGetValue(api, info) Then Return OpusErrorCodeEnum.InvalidHandle
    End SyncLock
    Return If(info Is Nothing, OpusErrorCodeEnum.FileNotOpen, OpusErrorCodeEnum.Success)
  End Function

End Class

''' <summary>
''' What GetHeader reports of an Opus file.
''' </summary>
Public Class OpusApiHeader
  Public Property ChannelCount As Integer
End Class
