' Polls three named global memory-mapped files, tied to a log id, that another process writes
' recorder messages into. Initialise must run first to set the log id and file names. Each Read
' opens any file not yet open, reads its whole view as text, parses non-blank content into a
' LoggingMessage and overwrites the start of the view with spaces. All messages parsed in one pass
' go out together through the NewMessages event. Close releases the views and mappings.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Management
Imports GaldeLio.Common5.Interfaces
Imports System.IO.MemoryMappedFiles
Imports GaldeLio.MLCore5
Imports System.Text
Imports System.IO

Public Class PeakFileGenerator

    Public Shared Function GeneratePeakFile(ByVal InFile As String, ByVal OutFile As String) As Integer

        Return 0

    End Function
End Class
Public Class RecorderMappedFileInterface
    Public Const FileCount As Integer = 3
    Public Const ViewSize As Integer = 1024

#Region "Events"
    Public Event NewMessages(ByVal sender As Object, ByVal e As MappedFileMessageArgs)
#End Region
#Region "Private Data"
    Private mLogId As Integer
    ''' <summary>
    ''' MappedFileInfo is a structure, so entries are always changed in place through mFiles(n); a
    ''' local copy would not keep IsOpen or the stream.
    ''' </summary>
    Private mFiles(FileCount - 1) As MappedFileInfo
    Private mEmptyBuffer() As Byte

#End Region

    Public Sub Initialise(ByRef LogId As Integer)

        mLogId = LogId
        mFiles(0) = New MappedFileInfo
        mFiles(0).Filename = "Global\MLRecorderMMF_1_" & LogId
        mFiles(1) = New MappedFileInfo
        mFiles(1).Filename = "Global\MLRecorderMMF_2_" & LogId
        mFiles(2) = New MappedFileInfo
        mFiles(2).Filename = "Global\MLRecorderMMF_3_" & LogId
        ' ViewSize spaces in the default code page; writing them over a consumed message makes the
        ' next Read see only whitespace and skip that file.
        mEmptyBuffer = Encoding.Default.GetBytes(StrDup(ViewSize, " "))

    End Sub
    Public Function Open(ByVal fileNum As Integer) As Boolean

        If Not mFiles(fileNum).IsOpen Then
            Try

                ' OpenExisting never creates the mapping; if it is absent the exception is
                ' swallowed and IsOpen stays False, so the next Read tries again.
                mFiles(fileNum).MappedFile = MemoryMappedFile.OpenExisting(mFiles(fileNum).Filename, System.IO.MemoryMappedFiles.MemoryMappedFileRights.ReadWrite)
                If mFiles(fileNum).MappedFile IsNot Nothing Then
                    ' Offset 0 and size 0 map the whole file, so the ViewStream.Length read below
                    ' covers the entire mapping.
                    mFiles(fileNum).ViewStream = mFiles(fileNum).MappedFile.CreateViewStream(0, 0, MemoryMappedFileAccess.ReadWrite)
                    mFiles(fileNum).IsOpen = True
                End If
            Catch ex As Exception
                'We were not able to open the file most likely because the producing application has not created it or it no longer exists
            End Try
        End If
        Return mFiles(fileNum).IsOpen

    End Function
    Public Sub Close()

        Dim count As Integer
        For count = 0 To FileCount - 1
            If mFiles(count).IsOpen Then
                If mFiles(count).ViewStream IsNot Nothing Then mFiles(count).ViewStream.Dispose()
                If mFiles(count).MappedFile IsNot Nothing Then mFiles(count).MappedFile.Dispose()
                mFiles(count).IsOpen = False
            End If
        Next

    End Sub
    Public Sub Read()

        ' Lazy leaves the list uncreated until a message parses, so IsValueCreated later shows
        ' whether anything arrived.
        Dim Messages As New Lazy(Of List(Of LoggingMessage))
        For count As Integer = 0 To FileCount - 1
            Open(count)
            If mFiles(count).IsOpen Then
                mFiles(count).ViewStream.Seek(0, SeekOrigin.Begin) 'read from the start
                Dim bytes As Byte()
                Using SourceReader As New BinaryReader(mFiles(count).ViewStream, System.Text.Encoding.Default, True)
                    bytes = SourceReader.ReadBytes(CInt(mFiles(count).ViewStream.Length))
                End Using
                Dim contents As String = Encoding.Default.GetString(bytes)
                ' A nonzero length converts to True, meaning the view holds more than whitespace.
                If contents.Trim.Length Then
                    Dim m As LoggingMessage = LoggingMessage.ParseRecorderMessage(contents)
                    If m IsNot Nothing Then
                        Messages.Value.Add(m)
                        'blank out this portion of the file
                        Try
                            ' Blanking runs only after a successful parse, so text that fails to
                            ' parse stays and is parsed again on each Read.
                            mFiles(count).ViewStream.Seek(0, SeekOrigin.Begin)
                            mFiles(count).ViewStream.Write(mEmptyBuffer, 0, mEmptyBuffer.Length)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Next
        ' The event is raised only when at least one message was parsed in this pass.
        If (Messages.IsValueCreated) Then
            RaiseEvent NewMessages(Me, New MappedFileMessageArgs(Messages.Value))
        End If
    End Sub
    Public Class MappedFileMessageArgs
        Inherits EventArgs
        Public Messages As List(Of LoggingMessage)
        Public Sub New(ByRef messageList As List(Of LoggingMessage))
            Messages = messageList

        End Sub


    End Class

#Region "Object Definitions"
    Private Structure MappedFileInfo
        Public MappedFile As MemoryMappedFile
        Public ViewStream As MemoryMappedViewStream
        Public IsOpen As Boolean
        Public Filename As String
    End Structure

#End Region
End Class
