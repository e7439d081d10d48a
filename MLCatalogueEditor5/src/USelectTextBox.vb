Public Class USelectTextBox
    Inherits TextBox

    ''' <summary> Are we allowing any character or not? </summary>
    Public Enum TextModeEnum
        Normal = 0
        UpperCase = 1
        LowerCase = 2
        Numbers = 3
    End Enum

    Private mTextMode As TextModeEnum

    Public Sub New()
        ' Giving Normal as the default.
        mTextMode = TextModeEnum.Normal
    End Sub

    ''' <summary>Setting the textbox mode.</summary>
    Public Property TextMode As TextModeEnum
        Set
            ' A value outside the four cases leaves both the mode and the casing unchanged.
            Select Case Value
                Case TextModeEnum.LowerCase
                    ' Set the textbox into LowerCase mode
                    Me.CharacterCasing = CharacterCasing.Lower
                    ' Change this UserControl to LowerCase.
                    mTextMode = TextModeEnum.LowerCase

                Case TextModeEnum.Normal
                    Me.CharacterCasing = CharacterCasing.Normal
                    mTextMode = TextModeEnum.Normal

                Case TextModeEnum.Numbers
                    ' Different from KeyUp events, KeyPress events do not handle the special characters.
                    ' Therefore, I just re-use the LimitKeys() procedure in this event.
                    ' See how the LimitKeys() procedure work.
                    Me.CharacterCasing = CharacterCasing.Normal
                    ' Numbers mode needs normal casing; the digit filtering happens in KeyPress.
                    mTextMode = TextModeEnum.Numbers

                Case TextModeEnum.UpperCase
                    Me.CharacterCasing = CharacterCasing.Upper
                    mTextMode = TextModeEnum.UpperCase

            End Select
        End Set
        Get
            Return mTextMode
        End Get
    End Property

    ''' <summary>When user clicked or tabbed into this UserControl, all the text will be automatically selected.</summary>
    Private Sub USelectTextBox_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' Calling SelectAll directly can be undone by the framework's own focus and mouse-click
        ' handling, which places the caret afterwards; BeginInvoke queues it to run after that
        ' processing.
        Me.BeginInvoke(Sub()
                           Me.SelectAll()
                       End Sub)
        '  https://stackoverflow.com/questions/8316854/wrong-textbox-gets-focus-gotfocus-event-works-but-doesnt-select-text-in-tab-ord
        '  Use BeginInvoke to delay the task until after the framework processing.
    End Sub

    ''' <summary>Handle the special situations.</summary>
    Private Sub USelectTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case Me.mTextMode
            Case TextModeEnum.Numbers
                ' Block the paste of anything that is not number.   i.e paste of alphabets
                If e.KeyCode = Keys.Insert AndAlso My.Computer.Keyboard.ShiftKeyDown = True Then
                    e.SuppressKeyPress = True
                End If
        End Select
    End Sub

    ''' <summary>Handle closed characters which user can enter here.</summary>
    Private Sub USelectTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        Select Case mTextMode
            Case TextModeEnum.Numbers
                LimitKeys(e, CheckStringTypeEnum.Numbers)
        End Select
    End Sub

    ''' <summary> ''' Limiting the Key using the CheckStringTypeEnum. </summary>
    Public Sub LimitKeys(ByRef e As KeyPressEventArgs, LimitTo As CheckStringTypeEnum)
        Select Case Asc(e.KeyChar)
            ' These pass unchecked: backspace, tab, enter, escape and 46 ('.'), so a period is
            ' always accepted in Numbers mode.
            Case 8, 9, 13, 27, 46
                Exit Sub
            Case Else
                If CheckString(e.KeyChar, LimitTo) = False Then
                    ' Setting Handled stops the character from being inserted into the text.
                    e.KeyChar = Chr(0)
                    e.Handled = True
                End If
        End Select
    End Sub
End Class
