' Stand-in for the commercial AudioSoundRecorder recording control, which no registry serves, on a
' machine without a sound card. It holds only the members that SelbeLix calls. Its input devices are a
' fixed set of stand-ins that record silence, and the spectrum is not drawn: it only keeps its window,
' its settings and whether it is shown. No MP3, AAC, OGG or WMA encoder can be had here, so every
' format is written as 16-bit PCM WAV data holding the recorded time, pauses left out.
Namespace AudioSoundRecorder

    ''' <summary>
    ''' Starting a recording checks the device and channel indexes against the fixed table, creates
    ''' the output file and restarts a stopwatch. Pause and Resume stop and restart that stopwatch,
    ''' update Status and raise their events at once. Stop turns the elapsed milliseconds into a
    ''' data length, writes a 44-byte header and extends the file to that length, so one second
    ''' gives 44100 frames of 4 bytes, which is 176400 data bytes. The recording mode and the
    ''' encoder settings are only stored.
    ''' </summary>
    Public Enum enumErrorCodes
        ERROR_OK = 0
        ERROR_INVALID_DEVICE = 1
        ERROR_INVALID_CHANNEL = 2
        ERROR_CANNOT_CREATE_FILE = 3
    End Enum

    Public Enum enumRecorderStates
        REC_STOPPED = 0
        REC_RECORDING = 1
        REC_PAUSED = 2
    End Enum

    Public Enum enumRecordingModes
        RECORD_DIRECT_SHOW = 0
    End Enum

    Public Enum enumEncodingFormats
        FORMAT_WAV = 0
        FORMAT_MP3 = 1
        FORMAT_MP4 = 2
        FORMAT_OGG = 3
        FORMAT_WMA = 4
    End Enum

    Public Enum enumAacEncodeModes
        AAC_BITRATE_CONTROL = 0
    End Enum

    Public Enum enumMp3EncodeModes
        MP3_VBR = 0
    End Enum

    Public Enum enumMp3EncodePresets
        MP3_PRESET_MEDIUM = 0
        MP3_PRESET_STANDARD = 1
    End Enum

    Public Enum enumOggEncodeModes
        OGG_QUALITY_CONTROL = 0
    End Enum

    Public Enum enumWmaEncodeModes
        WMA_CBR = 0
    End Enum

    Public Class RecordingStoppedEventArgs
        Inherits EventArgs
    End Class

    Public Class Mp3Settings
        Public Property Preset As enumMp3EncodePresets = enumMp3EncodePresets.MP3_PRESET_MEDIUM
    End Class

    Public Class EncodeFormatSettings
        Public ReadOnly Property MP3 As New Mp3Settings()
    End Class

    Public Class Spectrum
        Private _parentHwnd As Integer = 0
        Private _hwnd As Integer = 0
        Private _shown As Boolean = False

        Public Property ZoomPerc As Integer = 100
        Public Property BandsWidth As Integer = 3
        Public Property ColorBackground As Color = Color.Black

        Public Sub Create(ByVal hWndParent As Integer)
            _parentHwnd = hWndParent
        End Sub

        Public Sub SetHwnd(ByVal hWnd As Integer)
            _hwnd = hWnd
        End Sub

        Public Sub Show(ByVal visible As Boolean)
            _shown = visible
        End Sub
    End Class

    Public Class AudioSoundRecorder
        Inherits Control

        Private Const SampleRate As Integer = 44100
        Private Const Channels As Short = 2
        Private Const BlockAlign As Short = Channels * 2

        ' Each stand-in device with its channels.
        Private Shared ReadOnly Devices As String()() = {
            New String() {"Stand-in Microphone", "Microphone"},
            New String() {"Stand-in Line Input", "Line In", "Stereo Mix"}}

        Private ReadOnly _clock As New Stopwatch()
        Private _file As IO.FileStream = Nothing
        Private _mode As enumRecordingModes

        Public Event RecordingStopped(ByVal sender As Object, ByVal e As RecordingStoppedEventArgs)
        Public Event RecordingPaused(ByVal sender As Object, ByVal e As EventArgs)
        Public Event RecordingResumed(ByVal sender As Object, ByVal e As EventArgs)

        Public Property EncodeAacCustomString As String
        Public Property EncodeAacMode As enumAacEncodeModes
        Public Property EncodeAacQuality As Single
        Public Property EncodeAacWrapInMP4 As Boolean
        Public Property EncodeFormatForCdRipping As enumEncodingFormats
        Public Property EncodeFormatForExporting As enumEncodingFormats
        Public Property EncodeFormatForRecording As enumEncodingFormats
        Public Property EncodeMp3ABR As Integer
        Public Property EncodeMp3CBR As Integer
        Public Property EncodeMp3CustomString As String
        Public Property EncodeMp3Downmix As Boolean
        Public Property EncodeMp3Mode As enumMp3EncodeModes
        Public Property EncodeMp3Presets As enumMp3EncodePresets
        Public Property EncodeOggBitrate As Integer
        Public Property EncodeOggCustomString As String
        Public Property EncodeOggDownmix As Boolean
        Public Property EncodeOggMode As enumOggEncodeModes
        Public Property EncodeOggQuality As Single
        Public Property EncodeOggResampleFreq As Integer
        Public Property EncodeWmaCBR As Integer
        Public Property EncodeWmaMode As enumWmaEncodeModes
        Public Property EncodeWmaVBRQuality As Integer
        Public Property SilenceThreshold As Short

        Public ReadOnly Property EncodeFormats As New EncodeFormatSettings()
        Public ReadOnly Property DisplaySpectrum As New Spectrum()
        Public ReadOnly Property Status As enumRecorderStates = enumRecorderStates.REC_STOPPED

        Public Sub InitRecordingSystem()
            _Status = enumRecorderStates.REC_STOPPED
        End Sub

        Public Sub SetRecordingMode(ByVal mode As enumRecordingModes)
            _mode = mode
        End Sub

        Public Function GetInputDevicesCount() As Integer
            Return Devices.Length
        End Function

        Public Function GetInputDeviceDesc(ByVal device As Integer) As String
            Return Devices(device)(0)
        End Function

        Public Function GetInputDeviceChannelsCount(ByVal device As Integer) As Integer
            Return Devices(device).Length - 1
        End Function

        Public Function GetInputDeviceChannelDesc(ByVal device As Integer, ByVal channel As Integer) As String
            Return Devices(device)(channel + 1)
        End Function

        Public Function StartFromDirectSoundDevice(ByVal device As Integer, ByVal channel As Integer, ByVal file As String) As enumErrorCodes
            If (device < 0 OrElse device >= Devices.Length) Then
                Return enumErrorCodes.ERROR_INVALID_DEVICE
            End If
            If (channel < 0 OrElse channel >= GetInputDeviceChannelsCount(device)) Then
                Return enumErrorCodes.ERROR_INVALID_CHANNEL
            End If
            Try
                _file = New IO.FileStream(file, IO.FileMode.Create)
            Catch ex As Exception
                Return enumErrorCodes.ERROR_CANNOT_CREATE_FILE
            End Try
            _clock.Restart()
            _Status = enumRecorderStates.REC_RECORDING
            Return enumErrorCodes.ERROR_OK
        End Function

        Public Sub Pause()
            _clock.Stop()
            _Status = enumRecorderStates.REC_PAUSED
            RaiseEvent RecordingPaused(Me, EventArgs.Empty)
        End Sub

        Public Sub [Resume]()
            _clock.Start()
            _Status = enumRecorderStates.REC_RECORDING
            RaiseEvent RecordingResumed(Me, EventArgs.Empty)
        End Sub

        ' Writes the recorded time as silence into a finished WAV file. RecordingStopped is raised
        ' on the UI thread after Stop has returned.
        Public Sub [Stop]()
            _clock.Stop()
            Dim dataSize = CInt(_clock.ElapsedMilliseconds * SampleRate \ 1000) * BlockAlign
            Using w As New IO.BinaryWriter(_file)
                w.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
                w.Write(36 + dataSize)
                w.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                w.Write(16)
                w.Write(CShort(1))
                w.Write(Channels)
                w.Write(SampleRate)
                w.Write(SampleRate * BlockAlign)
                w.Write(BlockAlign)
                w.Write(CShort(16))
                w.Write(System.Text.Encoding.ASCII.GetBytes("data"))
                w.Write(dataSize)
                _file.SetLength(44 + dataSize)
            End Using
            _file = Nothing
            _Status = enumRecorderStates.REC_STOPPED
            BeginInvoke(New MethodInvoker(Sub() RaiseEvent RecordingStopped(Me, New RecordingStoppedEventArgs())))
        End Sub
    End Class

End Namespace
