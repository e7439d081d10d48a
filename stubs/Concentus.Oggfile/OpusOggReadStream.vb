' Stand-in for the Concentus.Oggfile package (not served): OpusOggReadStream reads the packets of an
' Ogg Opus file and decodes them with a Concentus OpusDecoder.
Imports System.IO
Imports Concentus.Structs

''' <summary>
''' Reads an Ogg Opus stream: the OpusHead on opening, then one audio packet at a time.
''' </summary>
Public Class OpusOggReadStream

  Private ReadOnly mDecoder As OpusDecoder
  Private ReadOnly mStream As Stream
  Private ReadOnly mPackets As New Queue(Of Byte())
  Private mPartial As New MemoryStream
  Private mPageGranule As Long
  Private mLastPage As Boolean
  Private mEnded As Boolean
  Private mDecodedPosition As Long
  Private mPcm As Short()

  ''' <summary>
  ''' Reads the OpusHead and OpusTags packets. The decoder may be Nothing when only the packets are
  ''' wanted.
  ''' </summary>
  Public Sub New(decoder As OpusDecoder, inputStream As Stream)
    mDecoder = decoder
    mStream = inputStream
    Dim head = ReadNextPacket()
    If head Is Nothing OrElse head.Length < 19 OrElse Text.Encoding.ASCII.GetString(head, 0, 8) <> "OpusHead" Then
      Throw New InvalidDataException("The stream is not an Ogg Opus stream.")
    End If
    ChannelCount = head(9)
    PreSkip = BitConverter.ToUInt16(head, 10)
    InputSampleRate = BitConverter.ToInt32(head, 12)
    Dim tags = ReadNextPacket()
    If tags Is Nothing OrElse tags.Length < 8 OrElse Text.Encoding.ASCII.GetString(tags, 0, 8) <> "OpusTags" Then
      Throw New InvalidDataException("The stream has no OpusTags packet.")
    End If
    If mDecoder IsNot Nothing Then mPcm = New Short(5760 * mDecoder.NumChannels - 1) {}
  End Sub

  Public ReadOnly Property ChannelCount As Integer
  Public ReadOnly Property PreSkip As Integer
  Public ReadOnly Property InputSampleRate As Integer

  ''' <summary>
  ''' The granule position (48 kHz samples, pre-skip included) of the last page read.
  ''' </summary>
  Public ReadOnly Property GranulePosition As Long
    Get
      Return mPageGranule
    End Get
  End Property

  Public ReadOnly Property HasNextPacket As Boolean
    Get
      Return FillQueue()
    End Get
  End Property

  ''' <summary>
  ''' Returns the next whole packet, or Nothing at the end of the stream.
  ''' </summary>
  Public Function ReadNextPacket() As Byte()
    Return If(FillQueue(), mPackets.Dequeue(), Nothing)
  End Function

  ''' <summary>
  ''' Decodes the next packet into interleaved samples at 48 kHz, without the pre-skip at the start
  ''' and the padding after the last page's granule position. Returns Nothing at the end.
  ''' </summary>
  Public Function DecodeNextPacket() As Short()
    Do
      Dim packet = ReadNextPacket()
      If packet Is Nothing Then Return Nothing
      Dim isLast = mLastPage AndAlso mPackets.Count = 0
      Dim samples = mDecoder.Decode(packet, 0, packet.Length, mPcm, 0, 5760, False)
      Dim first = Math.Max(0L, PreSkip - mDecodedPosition)
      Dim last As Long = samples
      If isLast Then last = Math.Min(last, mPageGranule - mDecodedPosition)
      mDecodedPosition += samples
      If last > first Then
        Dim channels = mDecoder.NumChannels
        Dim result = New Short(CInt((last - first) * channels) - 1) {}
        Array.Copy(mPcm, CInt(first) * channels, result, 0, result.Length)
        Return result
      End If
    Loop
  End Function

  ' Reads pages until a whole packet is queued; False at the end of the stream.
  Private Function FillQueue() As Boolean
    Do While mPackets.Count = 0 AndAlso Not mEnded
      ReadPage()
    Loop
    Return mPackets.Count > 0
  End Function

  Private Sub ReadPage()
    Dim header = ReadBytes(27)
    If header Is Nothing OrElse Text.Encoding.ASCII.GetString(header, 0, 4) <> "OggS" Then
      mEnded = True
      Exit Sub
    End If
    Dim flags = header(5)
    Dim lacing = ReadBytes(header(26))
    Dim body = ReadBytes(lacing.Sum(Function(b) CInt(b)))
    Dim page = header.Concat(lacing).Concat(body).ToArray()
    Array.Clear(page, 22, 4)
    If OggCrc.Compute(page) <> BitConverter.ToUInt32(header, 22) Then
      Throw New InvalidDataException("Ogg page checksum mismatch.")
    End If
    Dim granule = BitConverter.ToInt64(header, 6)
    If granule <> -1 Then mPageGranule = granule
    mLastPage = (flags And OggPageWriter.FlagLast) <> 0
    If mLastPage Then mEnded = True

    Dim pos = 0
    For Each size In lacing
      mPartial.Write(body, pos, size)
      pos += size
      If size < 255 Then
        mPackets.Enqueue(mPartial.ToArray())
        mPartial = New MemoryStream
      End If
    Next
  End Sub

  Private Function ReadBytes(count As Integer) As Byte()
    Dim buffer(count - 1) As Byte
    Dim got = 0
    Do While got < count
      Dim n = mStream.Read(buffer, got, count - got)
      If n = 0 Then
        If got = 0 AndAlso count > 0 Then Return Nothing
        Throw New EndOfStreamException("The Ogg stream ends inside a page.")
      End If
      got += n
    Loop
    Return buffer
  End Function

End Class
