Imports System.Runtime.CompilerServices

''' <summary>
''' Settings of this library shared by its host program.
''' </summary>
Public Class MLCore5Shared

    ''' <summary>
    ''' Sets the debug level and names the debug file after the part given, unless the host's debug
    ''' file already carries that name.
    ''' </summary>
    Public Shared Sub SetDebugMode(customFilePart As String, mode As DebugMode)
        ___BRDebug.DebugMode = mode
        If Not String.IsNullOrEmpty(customFilePart) AndAlso Not ___BRDebug.FileName.EndsWith("_" & customFilePart & ".txt") Then
            ___BRDebug.CustomFilePart = customFilePart
        End If
    End Sub

End Class

''' <summary>
''' The debug log as LogProcessor calls it; it writes through ___BRDebug under the caller's name. A
''' class, so that its members don't hide ___BRDebug's from the other files.
''' </summary>
Friend NotInheritable Class Debug

    Public Shared Sub EnterMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "")
        ___BRDebug.EnterMethod2(DebugMode.Normal, info, method)
    End Sub

    Public Shared Sub ExitMethod(Optional info As String = "", <CallerMemberName> Optional method As String = "")
        ___BRDebug.ExitMethod2(DebugMode.Normal, info, method)
    End Sub

    Public Shared Sub Append(text As String)
        ___BRDebug.Append(text)
    End Sub

    Public Shared Sub AppendException(ex As Exception)
        ___BRDebug.AppendException(ex)
    End Sub

End Class
