Partial Class frmStream
    Inherits System.Windows.Forms.Form

    Friend WithEvents lstMetadataFields As System.Windows.Forms.ListBox
    Friend WithEvents lblMetadataItems As System.Windows.Forms.Label
    Friend WithEvents cmsMetadata As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyMetadata As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdEditArchive As System.Windows.Forms.Button
    Friend WithEvents lblArchiveFormat As System.Windows.Forms.Label
    Friend WithEvents cmdEditStandard As System.Windows.Forms.Button
    Friend WithEvents lblStandardFormat As System.Windows.Forms.Label
    Friend WithEvents cmdEditProduction As System.Windows.Forms.Button
    Friend WithEvents lblProductionFormat As System.Windows.Forms.Label
    Friend WithEvents fraHardware As System.Windows.Forms.GroupBox
    Friend WithEvents cmdDeviceStatus As System.Windows.Forms.Button
    Friend WithEvents lblDBID As System.Windows.Forms.Label
    Friend WithEvents txtDABServicePassword As USelectTextBox
    Friend WithEvents txtDABServiceName As USelectTextBox
    Friend WithEvents txtSilenceStartTrigger As USelectTextBox
    Friend WithEvents txtSilenceAlarmEmail As USelectTextBox
    Friend WithEvents txtPulseSilenceAlarm As USelectTextBox
    Friend WithEvents txtURL As USelectTextBox
    Friend WithEvents txtStandardDays As USelectTextBox
    Friend WithEvents txtNetworkShare As USelectTextBox
    Friend WithEvents txtName As USelectTextBox
    Friend WithEvents txtDABPassThroughServicePassword As USelectTextBox
    Friend WithEvents txtDABPassThroughServiceName As USelectTextBox
    Friend WithEvents txtDABPassThroughIP As USelectTextBox
    Friend WithEvents cmdEditHardwareLine As System.Windows.Forms.Button
    Friend WithEvents lvwHardware As System.Windows.Forms.ListView
    Friend WithEvents colDevice As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLine As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRemoteName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLocalName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colServer As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblConfigureHW As System.Windows.Forms.Label
    Friend WithEvents pnlDiskSpaceSize As System.Windows.Forms.Panel
    Friend WithEvents lblDiskSpace As System.Windows.Forms.Label
    Friend WithEvents chkArchiveFormat As System.Windows.Forms.CheckBox
    Friend WithEvents txtDABPort As USelectTextBox
    Friend WithEvents lblDABListenPort As System.Windows.Forms.Label
    Friend WithEvents txtDABPassThroughPort As USelectTextBox
    Friend WithEvents chkDABPassThru As System.Windows.Forms.CheckBox
    Friend WithEvents lblDABPassPort As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblTotalDiskSize As System.Windows.Forms.Label
    Friend WithEvents pnlDiskSpaceTime As System.Windows.Forms.Panel
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblSize As System.Windows.Forms.Label
    Friend WithEvents lblTotalDiskTime As System.Windows.Forms.Label
    Friend WithEvents pnlArchiveFormatColour As System.Windows.Forms.Panel
    Friend WithEvents pnlStandardFormatColour As System.Windows.Forms.Panel
    Friend WithEvents pnlProductionFormatColour As System.Windows.Forms.Panel
    Friend WithEvents cmdRemoveHardwareLine As System.Windows.Forms.Button

End Class
