Imports System.Reflection
Imports System.Windows.Forms

Public Enum CheckStringTypeEnum
    Numbers = 0
End Enum

Partial Public Module ___BRDebug

    ''' <summary>
    ''' Writes the error to the debug log and, when show is True, tells the user in a message box.
    ''' what says what was being done, e.g. "saving the Catalogue".
    ''' </summary>
    Public Sub ReportError(what As String, ex As Exception, Optional show As Boolean = True)
        AppendException(ex)
        ReportError(what, ex.Message, show)
    End Sub

    Public Sub ReportError(what As String, message As String, show As Boolean)
        Dim text = "An error occurred while " & what & ":" & Environment.NewLine & Environment.NewLine & message
        Write(DebugMode.Normal, text)
        If show Then MessageBox.Show(text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

End Module

Public Module UiHelpers

    ''' <summary>
    ''' Sets the control's protected DoubleBuffered property, which stops lists from flickering as they repaint.
    ''' </summary>
    Public Sub EnableDoubleBuffering(ctl As Control, enable As Boolean)
        GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(ctl, enable, Nothing)
    End Sub

    ''' <summary>
    ''' True when every character of the text is of the kind asked for.
    ''' </summary>
    Public Function CheckString(text As String, kind As CheckStringTypeEnum) As Boolean
        Select Case kind
            Case CheckStringTypeEnum.Numbers
                Return text.All(AddressOf Char.IsDigit)
        End Select
        Return False
    End Function

End Module
