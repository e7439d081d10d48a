' Stand-in for the Concentus.Oggfile package (not served): OpusOggWriteStream puts the packets of a
' Concentus OpusEncoder into an Ogg Opus file (OpusHead and OpusTags pages, then audio pages).
Imports System.IO
Imports Concentus.Structs

''' <summary>
''' Writes interleaved 16-bit samples at 48 kHz as an Ogg Opus stream of 20 ms packets.
''' </summary>
Public Class OpusOggWriteStream

  Private Const FrameSize As Integer = 960 ' 20 ms at 48 kHz

  Private ReadOnly mEncoder As OpusEncoder
  Private ReadOnly mPages As OggPageWriter
  Private ReadOnly mPreSkip As Integer
  Private ReadOnly mFrame As Short()
  Private mFrameFill As Integer
  Private mEncodedSamples As Long
  Private mInputShorts As Long
  Private mFinished As Boolean

  Public Sub New(encoder As OpusEncoder, outputStream As Stream)
    mEncoder = encoder
    mPages = New OggPageWriter(outputStream)
    mPreSkip = encoder.Lookahead
    mFrame = New Short(FrameSize * encoder.NumChannels - 1) {}

    ' OpusHead: version 1, channels, pre-skip, input rate, gain 0, mapping family 0.
    Dim head As New MemoryStream
    Using w As New BinaryWriter(head)
      w.Write(Text.Encoding.ASCII.GetBytes("OpusHead"))
      w.Write(CByte(1))
      w.Write(CByte(encoder.NumChannels))
      w.Write(CUShort(mPreSkip))
      w.Write(CUInt(encoder.SampleRate))
      w.Write(CShort(0))
      w.Write(CByte(0))
    End Using
    mPages.AddPacket(head.ToArray())
    mPages.WritePage(0, OggPageWriter.FlagFirst)

    Dim vendor = Text.Encoding.UTF8.GetBytes("Concentus")
    Dim tags As New MemoryStream
    Using w As New BinaryWriter(tags)
      w.Write(Text.Encoding.ASCII.GetBytes("OpusTags"))
      w.Write(CUInt(vendor.Length))
      w.Write(vendor)
      w.Write(CUInt(0))
    End Using
    mPages.AddPacket(tags.ToArray())
    mPages.WritePage(0, 0)
  End Sub

  ''' <summary>
  ''' Adds count interleaved samples from data, starting at offset.
  ''' </summary>
  Public Sub WriteSamples(data As Short(), offset As Integer, count As Integer)
    Do While count > 0
      Dim n = Math.Min(count, mFrame.Length - mFrameFill)
      Array.Copy(data, offset, mFrame, mFrameFill, n)
      mFrameFill += n
      mInputShorts += n
      offset += n
      count -= n
      If mFrameFill = mFrame.Length Then EncodeFrame()
    Loop
  End Sub

  ''' <summary>
  ''' Encodes what is left, padded with silence until the encoder's delay (the pre-skip) has come out
  ''' too, and writes the last page, whose granule position cuts the padding off. The stream is left
  ''' open.
  ''' </summary>
  Public Sub Finish()
    If mFinished Then Exit Sub
    mFinished = True
    Dim lastGranule = mPreSkip + mInputShorts \ mEncoder.NumChannels
    Do While mFrameFill > 0 OrElse mEncodedSamples < lastGranule
      Array.Clear(mFrame, mFrameFill, mFrame.Length - mFrameFill)
      EncodeFrame()
    Loop
    mPages.WritePage(lastGranule, OggPageWriter.FlagLast)
    mPages.Flush()
  End Sub

  Private Sub EncodeFrame()
    Dim packet(1275 - 1) As Byte
    Dim length = mEncoder.Encode(mFrame, 0, FrameSize, packet, 0, packet.Length)
    Array.Resize(packet, length)
    mFrameFill = 0
    ' A page is closed before the packet that would take it past 255 lacing values; its granule
    ' position counts the samples of the packets it holds.
    If Not mPages.CanAdd(length) Then mPages.WritePage(mEncodedSamples, 0)
    mPages.AddPacket(packet)
    mEncodedSamples += FrameSize
  End Sub

End Class

''' <summary>
''' Collects packets into Ogg pages (RFC 3533) and writes them with their CRC.
''' </summary>
Friend Class OggPageWriter

  Public Const FlagContinued As Byte = 1
  Public Const FlagFirst As Byte = 2
  Public Const FlagLast As Byte = 4

  Private ReadOnly mStream As Stream
  Private ReadOnly mSerial As Integer = New Random().Next()
  Private mSequence As Integer
  Private ReadOnly mLacing As New List(Of Byte)
  Private ReadOnly mBody As New MemoryStream

  Public Sub New(stream As Stream)
    mStream = stream
  End Sub

  Public Function CanAdd(packetLength As Integer) As Boolean
    Return mLacing.Count + packetLength \ 255 + 1 <= 255
  End Function

  Public Sub AddPacket(packet As Byte())
    Dim rest = packet.Length
    Do While rest >= 255
      mLacing.Add(255)
      rest -= 255
    Loop
    mLacing.Add(CByte(rest))
    mBody.Write(packet, 0, packet.Length)
  End Sub

  Public Sub WritePage(granule As Long, flags As Byte)
    Dim page As New MemoryStream
    Using w As New BinaryWriter(page)
      w.Write(Text.Encoding.ASCII.GetBytes("OggS"))
      w.Write(CByte(0))
      w.Write(flags)
      w.Write(granule)
      w.Write(mSerial)
      w.Write(mSequence)
      w.Write(0) ' CRC, filled in below
      w.Write(CByte(mLacing.Count))
      w.Write(mLacing.ToArray())
      w.Write(mBody.ToArray())
    End Using
    Dim bytes = page.ToArray()
    BitConverter.GetBytes(OggCrc.Compute(bytes)).CopyTo(bytes, 22)
    mStream.Write(bytes, 0, bytes.Length)
    mSequence += 1
    mLacing.Clear()
    mBody.SetLength(0)
  End Sub

  Public Sub Flush()
    mStream.Flush()
  End Sub

End Class

''' <summary>
''' The Ogg page checksum: CRC-32, polynomial 0x04C11DB7, initial value 0, not reflected.
''' </summary>
Friend Module OggCrc

  Private ReadOnly mTable As UInteger() = MakeTable()

  Private Function MakeTable() As UInteger()
    Dim table(255) As UInteger
    For i = 0 To 255
      Dim r = CUInt(i) << 24
      For bit = 0 To 7
        r = If((r And &H80000000UI) <> 0, (r << 1) Xor &H4C11DB7UI, r << 1)
      Next
      table(i) = r
    Next
    Return table
  End Function

  Public Function Compute(page As Byte()) As UInteger
    Dim crc As UInteger = 0
    For Each b In page
      crc = (crc << 8) Xor mTable(CInt((crc >> 24) Xor b))
    Next
    Return crc
  End Function

End Module
