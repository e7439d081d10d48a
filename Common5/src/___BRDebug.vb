Imports System.IO

''' <summary>
''' Ordered by verbosity: Write drops an entry whose level is above DebugMode, so with Normal (1) an
''' Errors (2) or Detailed (5) entry is dropped, while a None (0) entry is written at every setting.
''' </summary>
Public Enum DebugMode
    None = 0
    Normal = 1
    Errors = 2
    Unexpected = 3
    Monitor = 4
    Detailed = 5
    All = 6
End Enum

Public Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
End Enum

''' <summary>
''' The programs' debug log: one text file per program (and custom part), named as the service's debug clean-up
''' expects (e.g. MLRecorderInstance5.-3.txt), in DebugFolder. Entries at a level above DebugMode are not written.
''' </summary>
Public Module ___BRDebug

    ''' <summary>
    ''' Serialises the appends of all threads to the one debug file.
    ''' </summary>
    Private ReadOnly mLock As New Object
    Private mFilePart As String = ""
    ''' <summary>
    ''' One nesting depth shared by all threads, moved by EnterMethod and ExitMethod; Write indents
    ''' two spaces per level and treats a negative depth as 0.
    ''' </summary>
    Private mDepth As Integer

    Public Property DebugMode As DebugMode = DebugMode.Normal
    Public Property CustomFilePart As String = ""

    ''' <summary>
    ''' HKLM SOFTWARE\GaldeLio\ value DebugPath, or else the temp folder's GaldeLio\Debug.
    ''' </summary>
    Public ReadOnly Property DebugFolder As String = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio", "DebugPath", Nothing),
                                                        Path.Combine(Path.GetTempPath, "GaldeLio", "Debug"))

    ''' <summary>
    ''' Sets the file part and reads /DEBUG=n from the arguments; errText gets a message when it fails.
    ''' </summary>
    Public Sub InitDebug(ByRef filePart As String, args As List(Of String))
        Try
            mFilePart = If(filePart, "")
            For Each arg In If(args, New List(Of String))
                ' A later /DEBUG= switch overrides an earlier one. Val reads the leading number,
                ' so /DEBUG=5x gives Detailed and /DEBUG=x gives None; a number too large for an
                ' Integer throws and ends in the Catch.
                If arg.ToUpper.StartsWith("/DEBUG=") Then DebugMode = CType(CInt(Val(arg.Substring(7))), DebugMode)
            Next
        Catch ex As Exception
            ' The caller's variable then holds the exception message in place of its file part,
            ' while mFilePart keeps the value already set.
            filePart = ex.Message
        End Try
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Dim name = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess.MainModule.FileName)
            ' Under Mono the process's module is the runtime itself, so the assembly's friendly
            ' name is used: MLRecorderInstance5.exe gives MLRecorderInstance5.
            If name.StartsWith("mono", StringComparison.OrdinalIgnoreCase) Then name = AppDomain.CurrentDomain.FriendlyName.Replace(".exe", "")
            ' Empty parts are skipped: file part -3 and no custom part give
            ' MLRecorderInstance5.-3.txt.
            For Each part In {mFilePart, CustomFilePart}
                If part <> "" Then name &= "." & part
            Next
            Return Path.Combine(DebugFolder, name & ".txt")
        End Get
    End Property

    Private Sub Write(mode As DebugMode, text As String)
        If mode > DebugMode Then Exit Sub
        ' A failure to write is swallowed, so logging never throws into the caller.
        Try
            SyncLock mLock
                ' The name is rebuilt for every entry, so a new CustomFilePart takes effect at the
                ' next entry, and the folder is made again if it was removed.
                Dim file = FileName
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.AppendAllText(file, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} [{Threading.Thread.CurrentThread.ManagedThreadId}] {New String(" "c, 2 * Math.Max(mDepth, 0))}{text}{Environment.NewLine}")
            End SyncLock
        Catch
        End Try
    End Sub

    Private Function Caller() As String
        ' Frame 0 is Caller itself; through EnterMethod(info), frames 1 and 2 are the two
        ' EnterMethod overloads, so frame 3 is the method that called EnterMethod(info).
        Dim method = New StackTrace().GetFrame(3)?.GetMethod
        Return If(method Is Nothing, "", method.DeclaringType?.Name & "." & method.Name)
    End Function

    Public Sub EnterMethod(Optional mode As DebugMode = DebugMode.Normal, Optional info As String = "")
        ' The entry line is written before the depth rises, and ExitMethod lowers it before
        ' writing, so a method's > and < lines share one indent and its inner lines sit two spaces
        ' deeper.
        Write(mode, "> " & Caller() & If(info <> "", " : " & info, ""))
        Threading.Interlocked.Increment(mDepth)
    End Sub

    Public Sub EnterMethod(info As String)
        EnterMethod(DebugMode.Normal, info)
    End Sub

    Public Sub ExitMethod(Optional mode As DebugMode = DebugMode.Normal, Optional info As String = "")
        Threading.Interlocked.Decrement(mDepth)
        Write(mode, "< " & Caller() & If(info <> "", " : " & info, ""))
    End Sub

    Public Sub ExitMethod(info As String)
        ExitMethod(DebugMode.Normal, info)
    End Sub

    Public Sub EnterMethod2(mode As DebugMode, Optional info As String = "", Optional method As String = "")
        EnterMethod(mode, If(method <> "", method & " ", "") & info)
    End Sub

    Public Sub ExitMethod2(mode As DebugMode, Optional info As String = "", Optional method As String = "")
        ExitMethod(mode, If(method <> "", method & " ", "") & info)
    End Sub

    Public Sub Append(ByRef text As String, Optional mode As DebugMode = DebugMode.Normal, Optional indent As DebugIndent = DebugIndent.None)
        Write(mode, text)
    End Sub

    Public Sub Append(mode As DebugMode, text As String)
        Write(mode, text)
    End Sub

    ''' <summary>
    ''' The same with the level given as a number.
    ''' </summary>
    Public Sub Append(mode As Integer, text As String)
        Write(CType(mode, DebugMode), text)
    End Sub

    Public Sub Append2(mode As DebugMode, text As String)
        Write(mode, text)
    End Sub

    Public Sub AppendException(mode As DebugMode, ex As Exception)
        Write(mode, "Exception: " & ex.ToString)
    End Sub

    Public Sub AppendException(ex As Exception)
        AppendException(DebugMode.Normal, ex)
    End Sub

    Public Sub AppendException2(ex As Exception)
        AppendException(DebugMode.Normal, ex)
    End Sub

End Module
