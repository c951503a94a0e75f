<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.asr = New AudioSoundRecorder.AudioSoundRecorder()
        Me.timerMonitor = New System.Windows.Forms.Timer(Me.components)
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.picSpectrum = New System.Windows.Forms.PictureBox()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSpectrum, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'asr
        '
        Me.asr.EncodeAacCustomString = Nothing
        Me.asr.EncodeAacMode = AudioSoundRecorder.enumAacEncodeModes.AAC_BITRATE_CONTROL
        Me.asr.EncodeAacQuality = 0.0!
        Me.asr.EncodeAacWrapInMP4 = False
        Me.asr.EncodeFormatForCdRipping = AudioSoundRecorder.enumEncodingFormats.FORMAT_WAV
        Me.asr.EncodeFormatForExporting = AudioSoundRecorder.enumEncodingFormats.FORMAT_WAV
        Me.asr.EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_WAV
        Me.asr.EncodeMp3ABR = 0
        Me.asr.EncodeMp3CBR = 0
        Me.asr.EncodeMp3CustomString = Nothing
        Me.asr.EncodeMp3Downmix = False
        Me.asr.EncodeMp3Mode = AudioSoundRecorder.enumMp3EncodeModes.MP3_VBR
        Me.asr.EncodeMp3Presets = AudioSoundRecorder.enumMp3EncodePresets.MP3_PRESET_MEDIUM
        Me.asr.EncodeOggBitrate = -1
        Me.asr.EncodeOggCustomString = ""
        Me.asr.EncodeOggDownmix = False
        Me.asr.EncodeOggMode = AudioSoundRecorder.enumOggEncodeModes.OGG_QUALITY_CONTROL
        Me.asr.EncodeOggQuality = 3.0!
        Me.asr.EncodeOggResampleFreq = -1
        Me.asr.EncodeWmaCBR = -1
        Me.asr.EncodeWmaMode = AudioSoundRecorder.enumWmaEncodeModes.WMA_CBR
        Me.asr.EncodeWmaVBRQuality = 100
        Me.asr.Location = New System.Drawing.Point(254, 67)
        Me.asr.Name = "asr"
        Me.asr.SilenceThreshold = CType(0, Short)
        Me.asr.Size = New System.Drawing.Size(48, 48)
        Me.asr.TabIndex = 41
        '
        'timerMonitor
        '
        Me.timerMonitor.Interval = 500
        '
        'pic
        '
        Me.pic.Image = My.Resources.microphone
        Me.pic.Location = New System.Drawing.Point(8, 5)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(36, 36)
        Me.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic.TabIndex = 43
        Me.pic.TabStop = False
        '
        'picSpectrum
        '
        Me.picSpectrum.Location = New System.Drawing.Point(57, 4)
        Me.picSpectrum.Name = "picSpectrum"
        Me.picSpectrum.Size = New System.Drawing.Size(137, 39)
        Me.picSpectrum.TabIndex = 42
        Me.picSpectrum.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(207, 47)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.picSpectrum)
        Me.Controls.Add(Me.asr)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Zenvitor Audio Recorder"
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSpectrum, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents asr As AudioSoundRecorder.AudioSoundRecorder
    Friend WithEvents picSpectrum As System.Windows.Forms.PictureBox
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents timerMonitor As System.Windows.Forms.Timer
End Class
