' Declares the designer-held controls and the state fields of the main form, which inherits
' LorvoRia.cMainBqaClnt. The controls fall into move controls with pan, tilt and zoom speed
' labels, an absolute-position group, compression and resolution boxes, an IO count display, and a
' playback tab with historical stepping buttons. Because the controls are declared WithEvents,
' handlers in the other half of this partial class can attach to them with Handles. The last
' fields hold a client object, an image viewer, a bitmap and a playback item identifier, and they
' are shared by those handlers.
Imports VideoOS.Platform
Imports VideoOS.Platform.Client

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmMain
    Inherits LorvoRia.cMainBqaClnt

    '''<summary>
    '''Required designer variable.
    '''</summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnStartMove As System.Windows.Forms.Button
    Friend WithEvents lblZOOMSpeed As System.Windows.Forms.Label
    Friend WithEvents lblZOOM As System.Windows.Forms.Label
    Friend WithEvents lblTILTSpeed As System.Windows.Forms.Label
    Friend WithEvents lblTILT As System.Windows.Forms.Label
    Friend WithEvents lblPANSpeed As System.Windows.Forms.Label
    Friend WithEvents lblPAN As System.Windows.Forms.Label
    Friend WithEvents grpAbsolutePosition As System.Windows.Forms.GroupBox
    Friend WithEvents txtNewCompression As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnSetCompression As System.Windows.Forms.Button
    Friend WithEvents lblCompression As System.Windows.Forms.Label
    Friend WithEvents txtCompression As System.Windows.Forms.TextBox
    Friend WithEvents txtYResolution As System.Windows.Forms.TextBox
    Friend WithEvents txtXResolution As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    ''' <summary>
    ''' The Ebues pair covers only pan and tilt, while the absolute trio below also has a zoom box,
    ''' so code that reads or fills these must not assume three matching boxes.
    ''' </summary>
    Friend WithEvents txtTILTEbuesPosition As System.Windows.Forms.TextBox
    Friend WithEvents txtPANEbuesPosition As System.Windows.Forms.TextBox
    Friend WithEvents txtZOOMAbsolutePosition As System.Windows.Forms.TextBox
    Friend WithEvents txtTILTAbsolutePosition As System.Windows.Forms.TextBox
    Friend WithEvents txtPANAbsolutePosition As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnSetAbsolutePosition As System.Windows.Forms.Button
    Friend WithEvents btnGetPos As System.Windows.Forms.Button
    Friend WithEvents btnTCP As System.Windows.Forms.Button
    Friend WithEvents btnLOG As System.Windows.Forms.Button
    Friend WithEvents lblIOCount As System.Windows.Forms.Label
    Friend WithEvents txtIOCount As System.Windows.Forms.TextBox
    ''' <summary>
    ''' This tab page groups the historical playback controls: the date picker, the Historical check
    ''' box, the panel and the step, play and stop buttons.
    ''' </summary>
    Friend WithEvents tcpPlayback As System.Windows.Forms.TabPage
    Friend WithEvents dtpHistorical As System.Windows.Forms.DateTimePicker
    Friend WithEvents panelPlayback As System.Windows.Forms.Panel
    Friend WithEvents btnHistPic As System.Windows.Forms.Button
    Friend WithEvents chbHistorical As System.Windows.Forms.CheckBox
    Friend WithEvents btnHistPlayBwd As System.Windows.Forms.Button
    Friend WithEvents btnHistStop As System.Windows.Forms.Button
    Friend WithEvents btnHistPlayFwd As System.Windows.Forms.Button
    Friend WithEvents btnHistStepFwd As System.Windows.Forms.Button
    Friend WithEvents btnHistStepBack As System.Windows.Forms.Button
    ''' <summary>
    ''' The BackgroundWorker raises DoWork on a thread-pool thread, so handlers must marshal any
    ''' control access back to the UI thread.
    ''' </summary>
    Friend WithEvents PlaybackBackgroundWorker As System.ComponentModel.BackgroundWorker

    ' Local variables
    ''' <summary>
    ''' Because this is WithEvents, every handler bound with Handles follows the object held here:
    ''' assigning a new client moves them to it, and assigning Nothing unhooks them.
    ''' </summary>
    Private WithEvents m_oMSClient As cInterfaceMilestone

    Private WithEvents m_ImageViewer As ImageViewerControl
    Private m_Bitmap As System.Drawing.Bitmap
    ''' <summary>
    ''' An FQID is the VideoOS.Platform identifier of a configuration item, kept here as the item
    ''' playback refers to.
    ''' </summary>
    Private m_PlaybackFQID As FQID

End Class
