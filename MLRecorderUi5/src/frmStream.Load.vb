' Prepares the stream settings form when it loads. It turns on double buffering for the disk-space
' panels and hardware list, and moves the source URL frame onto the audio page. On the Standard
' product it swaps the hardware and preview options for notices. It then stores the root of the
' largest fixed drive in mLargestDrive and covers the selected metadata sub-tab with the pro-only
' notice. Non-administrators get a shield on the save button.
Partial Public Class frmStream
    Inherits System.Windows.Forms.Form

    Private Sub frmStream_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        EnableDoubleBuffering(pnlDiskSpaceSize, True)
        EnableDoubleBuffering(pnlDiskSpaceTime, True)
        EnableDoubleBuffering(lvwHardware, True)

        pageAudio.Controls.Add(fraSourceURL)

        If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Standard Then
            lblNoHardware.Text = "Hardware logging is not available in the Standard version of Myriad Logging Recorder v5."
            fraHardware.Visible = False
            fraNoHardware.Visible = True
            ' fraNoHardware is moved out of fraHardware onto the tab page because a child of the
            ' hidden fraHardware would stay hidden too.
            fraHardware.Controls.Remove(fraNoHardware)
            tabPageHardware.Controls.Add(fraNoHardware)
            fraNoHardware.Location = New System.Drawing.Point(3, 3)
            fraNoHardware.Size = New System.Drawing.Point(fraHardware.Width, fraHardware.Height)
            ' Centres the label vertically, e.g. frame height 200 and label height 20 give Top 90.
            lblNoHardware.Top = CInt((fraNoHardware.Height - lblNoHardware.Height) / 2)

            fraCreatePreviews.Enabled = False
            chkCreatePreviews.Text = "Create preview audio files (This feature is not available in the Standard version)."

        End If

        GetLargestDriveLetter()
        ShowProOnlyFrame()

        If Not My.User.CurrentPrincipal.IsInRole("BUILTIN\Administrators") Then
            ' BCM_SETSHIELD only draws the shield on buttons with FlatStyle.System, so the style
            ' is set before the message is sent.
            cmdSave.FlatStyle = Windows.Forms.FlatStyle.System
            NativeMethods.SendMessage(cmdSave.Handle, Globals.BCM_SETSHIELD, 0, New IntPtr(1))
        End If

    End Sub

    ''' <summary>
    ''' One fraProOnly overlay is shared by the DAB, Twitter and EPG sub-tabs, so it is moved onto
    ''' whichever of them is selected; Now Playing hides it instead.
    ''' </summary>
    Private Sub ShowProOnlyFrame()
        If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Standard Then
            Select Case tabSubMetadata.SelectedIndex
                Case SubTabNowPlaying
                    fraProOnly.Visible = False
                    Exit Sub
                Case SubTabDab
                    lblProOnly.Text = "DAB logging is not available in the Standard version of Myriad Logging Recorder v5."
                    fraProOnly.Location = fraDAB.Location
                    fraProOnly.Parent.Controls.Remove(fraProOnly)
                    tabMetaDAB.Controls.Add(fraProOnly)
                Case SubTabTwitter
                    lblProOnly.Text = "Social Media logging is not available in the Standard version of Myriad Logging Recorder v5."
                    fraProOnly.Location = fraTwitter.Location
                    fraProOnly.Parent.Controls.Remove(fraProOnly)
                    tabMetaTwitter.Controls.Add(fraProOnly)
                Case SubTabEpg
                    lblProOnly.Text = "EPG logging is not available in the Standard version of Myriad Logging Recorder v5."
                    fraProOnly.Location = fraEPG.Location
                    fraProOnly.Parent.Controls.Remove(fraProOnly)
                    tabMetaEPG.Controls.Add(fraProOnly)
            End Select

            ' Sizing after the move makes the overlay cover the whole new parent page.
            fraProOnly.Size = fraProOnly.Parent.Size
            fraProOnly.BringToFront()
            fraProOnly.Visible = True
        Else
            fraProOnly.Visible = False
        End If
    End Sub

    Private Sub GetLargestDriveLetter()
        ' Only fixed drives count, ordered by total size with the largest first.
        Dim oDrives = From dr As IO.DriveInfo In My.Computer.FileSystem.Drives Where dr.DriveType = IO.DriveType.Fixed
                      Order By dr.TotalSize Descending

        Dim largestDrive = oDrives.Take(1).FirstOrDefault

        ' With no fixed drive the query is empty, so mLargestDrive keeps its previous value.
        If largestDrive IsNot Nothing Then mLargestDrive = largestDrive.RootDirectory.FullName
    End Sub

    Private Sub EnableSaveButton()
        cmdSave.Enabled = True
    End Sub


End Class
