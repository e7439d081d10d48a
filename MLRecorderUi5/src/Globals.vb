Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' The user interface's own constants and helpers.
''' </summary>
Public Module Globals

    ''' <summary>
    ''' The button message that draws the elevation shield on a system-styled button.
    ''' </summary>
    Public Const BCM_SETSHIELD As Integer = &H160C

    ''' <summary>
    ''' Keeps the window's position and size under the key in the current user's registry, unless
    ''' the window is minimised or maximised.
    ''' </summary>
    Public Sub WriteWindowPosition(frm As Form, regKey As String)
        If frm.WindowState <> FormWindowState.Normal Then Exit Sub
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(regKey)
            key.SetValue("Left", frm.Left)
            key.SetValue("Top", frm.Top)
            key.SetValue("Width", frm.Width)
            key.SetValue("Height", frm.Height)
        End Using
    End Sub

End Module

Public Class RegexUtils

    ''' <summary>
    ''' True for an address of the form name@domain.tld with no spaces.
    ''' </summary>
    Public Function IsValidEmail(address As String) As Boolean
        Return Regex.IsMatch(If(address, ""), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

End Class
