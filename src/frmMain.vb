' Runs as a hidden helper window that records audio and draws a spectrum inside a window owned by
' the parent program that launched it. appLoad parses three command-line arguments into
' RecordingArgs, ParentWindowArgs and SpectrumArgs, hands the form's recorder and picture box to
' the shared state in Operate, and starts recording. After that the parent drives the recorder
' with WM_COPYDATA strings, each starting with a two-character MessageType code that DefWndProc
' and parseMessage dispatch, and results are sent back through WinAPI.sendMessageToWindow. Because
' appClosing cancels every close, the process ends itself with Application.Exit followed by Kill,
' either when recording stops or when timerMonitor finds the parent process gone.
Partial Public Class frmMain
    Public Class Tools
        Public Shared Function Color2UInteger(ByVal Col As Color) As UInteger
            ' Packs the colour into the 0x00BBGGRR layout of a Windows COLORREF, with blue in the
            ' high byte and red in the low byte. For example R=255, G=128, B=1 gives the string
            ' "&H000180FF", which is 98559.
            Dim sr As String = Hex(Col.R)
            Dim sg As String = Hex(Col.G)
            Dim sb As String = Hex(Col.B)

            ' Hex drops leading zeros, so each channel is padded to two digits to keep the byte
            ' positions fixed.
            If (sr.Length = 1) Then
                sr = "0" + sr
            End If
            If (sg.Length = 1) Then
                sg = "0" + sg
            End If
            If (sb.Length = 1) Then
                sb = "0" + sb
            End If


            Dim str As String = "&H00" + sb + sg + sr

            ' VB string-to-number conversion accepts the "&H" hex prefix, so the text is read as
            ' hex rather than decimal.
            Dim ui As UInteger = CType(str, UInteger)

            Return ui
        End Function

        ''' <summary>
        ''' Inverse of Color2UInteger: FromArgb reads the value as 0xAARRGGBB, so swapping R and B
        ''' restores the colour. 98559 gives an opaque colour with R=255, G=128, B=1. Values from
        ''' Color2UInteger keep the top byte zero, so they fit the Integer that FromArgb takes.
        ''' </summary>
        Public Shared Function UInteger2Color(ByVal u As UInteger) As Color
            Dim c = Color.FromArgb(u)
            Return Color.FromArgb(c.B, c.G, c.R)
        End Function

        Public Shared Function isXP() As Boolean
            Dim ov = System.Environment.OSVersion
            ' Major version 6 is Windows Vista, so True means an XP-era or older system.
            ' startRecording uses this to decide whether to search input channels by name.
            If (ov.Version.Major < 6) Then
                Return True
            Else
                Return False
            End If

        End Function


        ''' <summary>
        ''' Encodes with the default ANSI code page and copies bytes into a buffer that grows only
        ''' up to the last nonzero byte. Trailing NUL bytes are therefore dropped, while interior
        ''' zeros stay as zero. "Mic" followed by two NULs becomes "Mic". If every byte is zero, b_l
        ''' stays Nothing, GetString throws, and the catch returns "".
        ''' </summary>
        Public Shared Function TrimByByte(ByVal content As String) As String
            Try
                If (content <> "") Then
                    Dim b As Byte() = System.Text.Encoding.Default.GetBytes(content)

                    Dim b_l As Byte() = Nothing

                    For i = 0 To b.Length - 1
                        If (b(i) <> 0) Then
                            ' The index is i, not a running count, so skipped zero bytes leave
                            ' zero-filled gaps rather than being removed.
                            ReDim Preserve b_l(i)
                            b_l(i) = b(i)
                        End If
                    Next

                    Dim s As String = System.Text.Encoding.Default.GetString(b_l).Trim()
                    Return s
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Function


        Public Class Base64
            ''' <summary>
            ''' The input is trimmed before encoding, so leading or trailing spaces never survive a
            ''' round trip through Decoder.
            ''' </summary>
            Public Shared Function Encoder(ByVal content As String) As String

                content = content.Trim()

                Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(content)

                Dim s As String = Convert.ToBase64String(b)

                Return Trim(s)

            End Function

            ''' <summary>
            ''' Any text that is not valid Base64 yields "", so a malformed field becomes an empty
            ''' name instead of an exception.
            ''' </summary>
            Public Shared Function Decoder(ByVal content As String) As String
                Try
                    content = content.Trim()
                    Dim b As Byte() = Convert.FromBase64String(content)

                    Dim s As String = System.Text.Encoding.UTF8.GetString(b)

                    Return s


                Catch ex As Exception
                    Return ""
                End Try

            End Function
        End Class
    End Class

    Public Class RecordingArgs
        Property deviceName As String = ""
        Property channelName As String = ""
        Property deviceID As Integer = 0
        Property channelID As Integer = 0
        Property format As String = "mp3"
        Property file As String = ""

        ''' <summary>
        ''' Expects "name|channel|format|file" with the name, channel and file fields Base64-encoded
        ''' UTF-8 and the format as plain text. Extra fields are ignored, and fewer than four give
        ''' Nothing. deviceID and channelID are not parsed here; startRecording fills them in by
        ''' matching names.
        ''' </summary>
        Public Shared Function parseArgs(ByVal msg As String) As RecordingArgs
            Dim ss = msg.Split("|")
            If (Not ss.Length < 4) Then
                Dim o = New RecordingArgs()
                o.deviceName = Tools.Base64.Decoder(ss(0))
                o.channelName = Tools.Base64.Decoder(ss(1))
                o.format = ss(2)
                o.file = Tools.Base64.Decoder(ss(3))
                Return o
            Else
                Return Nothing
            End If

        End Function

    End Class

    Public Class SpectrumArgs
        Property handle As UInteger = 0
        Property zoomPerc As Integer = 100
        Property bandsWidth As Integer = 3
        Property backColor As Color = Color.Empty

        ''' <summary>
        ''' Expects "handle|zoom|bandsWidth[|color]". Numbers are converted implicitly, so
        ''' non-numeric text throws to the caller. The colour field is optional.
        ''' </summary>
        Public Shared Function parseArgs(ByVal msg As String) As SpectrumArgs
            Dim ss = msg.Split("|")
            If (Not ss.Length < 3) Then
                Dim o = New SpectrumArgs()
                o.handle = ss(0)
                o.zoomPerc = ss(1)
                o.bandsWidth = ss(2)
                ' With exactly three fields, ss(3) throws and is swallowed, leaving backColor as
                ' Color.Empty. startRecording then keeps the spectrum's default background.
                Try
                    o.backColor = Tools.UInteger2Color(ss(3))
                Catch ex As Exception

                End Try
                Return o
            Else
                Return Nothing
            End If

        End Function
    End Class

    Public Class ParentWindowArgs
        '主窗体句柄及进程ID
        Property handle As UInteger = 0
        Property processID As UInteger = 0

        ''' <summary>
        ''' Expects "handle|processID". The handle becomes WinAPI.parentHandle, and timerMonitor
        ''' polls the process ID.
        ''' </summary>
        Public Shared Function parseArgs(ByVal msg As String) As ParentWindowArgs
            Dim ss = msg.Split("|")
            If (Not ss.Length < 2) Then
                Dim o = New ParentWindowArgs()
                o.handle = ss(0)
                o.processID = ss(1)
                Return o
            Else
                Return Nothing
            End If

        End Function
    End Class

    ''' <summary>
    ''' Codes 02, 03, 04 and 08 arrive from the parent and are dispatched by parseMessage. Codes 05,
    ''' 06 and 07 are only sent back to the parent.
    ''' </summary>
    Public Class MessageType


        Public Shared ReadOnly Property msgPauseRecording() As String
            Get
                Return "02"
            End Get
        End Property

        Public Shared ReadOnly Property msgResumeRecording() As String
            Get
                Return "03"
            End Get
        End Property

        Public Shared ReadOnly Property msgStopRecording() As String
            Get
                Return "04"
            End Get
        End Property

        Public Shared ReadOnly Property msgRecordingStopped() As String
            Get
                Return "05"
            End Get
        End Property

        Public Shared ReadOnly Property msgStartRecordingOK() As String
            Get
                Return "06"
            End Get
        End Property

        Public Shared ReadOnly Property msgStartRecordingError() As String
            Get
                Return "07"
            End Get
        End Property

        Public Shared ReadOnly Property msgChangeSpectrumBackColor() As String
            Get
                Return "08"
            End Get
        End Property

    End Class

    Public Class WinAPI
        ''' <summary>
        ''' Zero means no parent is known, so every call that sends or activates does nothing until
        ''' appLoad sets this.
        ''' </summary>
        Public Shared Property parentHandle As Integer = 0
        Public Const WM_COPYDATA As Integer = &H4A

        <System.Runtime.InteropServices.StructLayout( _
        System.Runtime.InteropServices.LayoutKind.Sequential)> _
        Public Structure COPYDATASTRUCT
            Public dwData As System.IntPtr
            Public cbData As Integer
            ''' <summary>
            ''' The string is marshalled as a null-terminated ANSI buffer, which matches the
            ''' Encoding.Default byte count used for cbData.
            ''' </summary>
            <System.Runtime.InteropServices.MarshalAs( _
            System.Runtime.InteropServices.UnmanagedType.LPStr)> _
            Public lpData As String
        End Structure

        <System.Runtime.InteropServices.DllImport("user32.dll")> _
        Private Shared Function SetForegroundWindow( _
            ByVal hWnd As IntPtr) As Boolean

        End Function

        <System.Runtime.InteropServices.DllImport("User32.dll")> _
        Private Shared Function SendMessage( _
        ByVal hWnd As Integer, _
        ByVal Msg As Integer, ByVal wParam As Integer, _
        ByRef lParam As COPYDATASTRUCT _
        ) As Integer

        End Function

        <System.Runtime.InteropServices.DllImport("User32.dll")> _
        Private Shared Function FindWindow( _
        ByVal lpClassName As String, _
        ByVal lpWindowName As String) As Integer
        End Function

        ''' <summary>
        ''' The payload is the code followed by the text, for example "07" plus an error
        ''' description. SendMessage blocks until the parent's window procedure returns.
        ''' </summary>
        Public Shared Function sendMessageToWindow(ByVal messageType As String, Optional ByVal message As String = "") As Boolean
            Dim hWnd As Integer = parentHandle
            Dim result As Integer
            Dim cd As COPYDATASTRUCT
            If (hWnd <> 0) Then
                Dim v As Byte() = System.Text.Encoding.Default.GetBytes(messageType & message)
                Dim byteCounts As Integer = v.Length
                cd.lpData = messageType & message

                ' The extra byte covers the terminating NUL of the ANSI string. The payload "065"
                ' is three bytes, so cbData is 4.
                cd.cbData = byteCounts + 1

                result = SendMessage(hWnd, WM_COPYDATA, 0, cd)

                ' The host returns nonzero when it handled the message. With no parent handle
                ' nothing is sent and the result is False.
                Return result <> 0
            Else
                Return False
            End If


        End Function

        Public Shared Sub ActivateParentWindow()
            ' As in sendMessageToWindow, nothing is done without a parent handle.
            If (parentHandle <> 0) Then
                SetForegroundWindow(New IntPtr(parentHandle))
            End If
        End Sub
    End Class

    Public Class Operate

        ''' <summary>
        ''' Shared so that event handlers and the message dispatch, which have no form instance,
        ''' reach the one recorder that appLoad assigns.
        ''' </summary>
        Private Shared _audioRecorder As AudioSoundRecorder.AudioSoundRecorder = Nothing

        Public Shared Property Pic As PictureBox = Nothing


        ''' <summary>
        ''' Each assignment attaches another set of handlers. Assign once, before startRecording.
        ''' </summary>
        Public Shared Property audioRecorder() As AudioSoundRecorder.AudioSoundRecorder
            Get
                Return _audioRecorder
            End Get
            Set(ByVal value As AudioSoundRecorder.AudioSoundRecorder)
                '设置recorder更新事件
                _audioRecorder = value
                AddHandler _audioRecorder.RecordingStopped, AddressOf RecordingStopped
                AddHandler _audioRecorder.RecordingPaused, AddressOf RecordingPaused
                AddHandler _audioRecorder.RecordingResumed, AddressOf RecordingResumed

            End Set
        End Property

        ''' <summary>
        ''' appClosing cancels the close that Application.Exit asks for, so Kill is what actually
        ''' ends the process after the parent has been told.
        ''' </summary>
        Private Shared Sub RecordingStopped(ByVal sender As Object, ByVal e As AudioSoundRecorder.RecordingStoppedEventArgs)
            WinAPI.sendMessageToWindow(MessageType.msgRecordingStopped)

            Application.Exit()
            Process.GetCurrentProcess().Kill()


        End Sub

        ''' <summary>
        ''' Pic must be set before recording can pause, since these handlers write to it directly.
        ''' </summary>
        Private Shared Sub RecordingPaused(ByVal sender As Object, ByVal e As EventArgs)
            Pic.Image = My.Resources.microphonePaused
        End Sub

        Private Shared Sub RecordingResumed(ByVal sender As Object, ByVal e As EventArgs)
            Pic.Image = My.Resources.microphone
        End Sub

        ''' <summary>
        ''' The order matters: the recording system is initialised and the mode and encoding are set
        ''' before the device lookup and start. A format other than the five listed leaves the
        ''' encoding at whatever the recorder already had.
        ''' </summary>
        Public Shared Sub startRecording(ByVal _recordingArgs As RecordingArgs, ByVal _spectrumArgs As SpectrumArgs)

            With audioRecorder

                .InitRecordingSystem()

                '设置录音模式
                .SetRecordingMode(AudioSoundRecorder.enumRecordingModes.RECORD_DIRECT_SHOW)

                Dim format = _recordingArgs.format

                '设置编码格式
                If (format = "mp3") Then
                    .EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_MP3
                    .EncodeFormats.MP3.Preset = AudioSoundRecorder.enumMp3EncodePresets.MP3_PRESET_STANDARD  '设置vbr
                ElseIf (format = "aac") Then
                    .EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_MP4
                ElseIf (format = "ogg") Then
                    .EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_OGG

                ElseIf (format = "wav") Then
                    .EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_WAV

                ElseIf (format = "wma") Then
                    .EncodeFormatForRecording = AudioSoundRecorder.enumEncodingFormats.FORMAT_WMA

                End If

                '根据device名字获取ID
                Dim nDevices = .GetInputDevicesCount()
                Dim deviceName As String

                ' The device is chosen by comparing the trimmed description with the requested
                ' name. If nothing matches, deviceID keeps its default of 0, so the first input
                ' device is used.
                For i = 0 To nDevices - 1

                    deviceName = Tools.TrimByByte(.GetInputDeviceDesc(i))

                    If (deviceName = _recordingArgs.deviceName) Then
                        _recordingArgs.deviceID = i

                        ' On pre-Vista systems a matching device's channels are searched by name,
                        ' and channelID stays 0 if none matches. This branch does not leave the
                        ' outer loop, so a later device with the same name overrides the earlier
                        ' one. On newer systems channel 0 is taken and the search stops at the
                        ' first match.
                        If (Tools.isXP) Then
                            '根据channelName获取ID
                            Dim nChannels = .GetInputDeviceChannelsCount(i)
                            Dim channelName As String
                            For j = 0 To nChannels - 1
                                channelName = .GetInputDeviceChannelDesc(i, j)
                                If (channelName = _recordingArgs.channelName) Then
                                    _recordingArgs.channelID = j
                                    Exit For
                                End If
                            Next


                        Else
                            _recordingArgs.channelID = 0
                            Exit For
                        End If

                    End If

                Next

                '显示spectrum
                Dim spectrum = .DisplaySpectrum

                ' The spectrum is drawn into the parent's window given by the handle, not into
                ' this hidden form.
                spectrum.Create(_spectrumArgs.handle)

                spectrum.SetHwnd(_spectrumArgs.handle)

                spectrum.ZoomPerc = _spectrumArgs.zoomPerc
                ' A width of zero or less keeps the recorder's default band width.
                If (_spectrumArgs.bandsWidth > 0) Then
                    spectrum.BandsWidth = _spectrumArgs.bandsWidth
                End If

                If (_spectrumArgs.backColor <> Color.Empty) Then
                    spectrum.ColorBackground = _spectrumArgs.backColor
                End If


                spectrum.Show(True)
                spectrum = Nothing

                '开始录音
                Dim result = .StartFromDirectSoundDevice(_recordingArgs.deviceID, _recordingArgs.channelID, _recordingArgs.file)
                ' The parent always gets a reply: 06 on success, or 07 followed by the result's
                ' ToString text.
                If (result = AudioSoundRecorder.enumErrorCodes.ERROR_OK) Then
                    WinAPI.sendMessageToWindow(MessageType.msgStartRecordingOK)
                Else
                    WinAPI.sendMessageToWindow(MessageType.msgStartRecordingError, result.ToString())
                End If

            End With

        End Sub

        Public Shared Sub pauseRecording()
            Dim recorder = audioRecorder
            ' Messages that arrive in the wrong state are ignored. For example, pause while
            ' paused does nothing.
            If (recorder.Status = AudioSoundRecorder.enumRecorderStates.REC_RECORDING) Then
                recorder.Pause()
            End If
        End Sub

        ''' <summary>
        ''' Stop finishes the file and raises RecordingStopped, which notifies the parent and ends
        ''' this process.
        ''' </summary>
        Public Shared Sub stopRecording()
            Dim recorder = audioRecorder
            ' A paused recording is stopped too, so that it is finished and its file released.
            If (recorder.Status = AudioSoundRecorder.enumRecorderStates.REC_RECORDING OrElse recorder.Status = AudioSoundRecorder.enumRecorderStates.REC_PAUSED) Then
                recorder.Stop()
            End If
        End Sub

        ''' <summary>
        ''' Only a paused recording is resumed. Resume in any other state does nothing.
        ''' </summary>
        Public Shared Sub resumeRecording()
            Dim recorder = audioRecorder
            If (recorder.Status = AudioSoundRecorder.enumRecorderStates.REC_PAUSED) Then
                recorder.Resume()
            End If
        End Sub

        ''' <summary>
        ''' content is a decimal number in the 0x00BBGGRR layout. "255" becomes pure red, and
        ''' non-numeric text is ignored.
        ''' </summary>
        Public Shared Sub changeBackColor(ByVal content As String)
            Dim recorder As AudioSoundRecorder.AudioSoundRecorder = audioRecorder


            If (IsNumeric(content)) Then
                recorder.DisplaySpectrum.ColorBackground = Tools.UInteger2Color(CType(content, UInteger))
            End If

        End Sub


    End Class

    Public Sub New()
        InitializeComponent()
    End Sub


    Private _recordingArgs As RecordingArgs = Nothing
    Private _spectrumArgs As SpectrumArgs = Nothing
    Private _parentWindowArgs As ParentWindowArgs = Nothing

    ''' <summary>
    ''' WM_COPYDATA is consumed here and not passed to the base procedure. Every other message keeps
    ''' default handling.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)


        Select Case m.Msg
            Case WinAPI.WM_COPYDATA

                Dim cs As New WinAPI.COPYDATASTRUCT()
                ' The payload is copied into a COPYDATASTRUCT during this call, because the
                ' sender's buffer is valid only while SendMessage is in progress.
                cs = m.GetLParam(cs.GetType())
                Dim content As String = cs.lpData

                parseMessage(content)


            Case Else
                MyBase.DefWndProc(m)
        End Select


    End Sub

    ''' <summary>
    ''' The first two characters select the action and the rest is its argument. "08255" becomes
    ''' type "08" with content "255". Unrecognised codes are ignored.
    ''' </summary>
    Private Sub parseMessage(ByVal msg As String)
        Dim msgType = msg.Substring(0, 2)
        Dim content = msg.Substring(2)


        Select Case msgType
            Case MessageType.msgPauseRecording
                Operate.pauseRecording()

            Case MessageType.msgResumeRecording
                Operate.resumeRecording()

            Case MessageType.msgStopRecording
                Operate.stopRecording()

            Case MessageType.msgChangeSpectrumBackColor
                Operate.changeBackColor(content)

        End Select


    End Sub


    ''' <summary>
    ''' args(0) is the program path, so four entries means three real arguments. Any fewer and End
    ''' terminates at once. Exceptions are swallowed, so a failure here leaves the hidden form
    ''' running without reporting anything.
    ''' </summary>
    Private Sub appLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Me.Visible = False
            Me.Opacity = 0
            Me.ShowIcon = False

            Dim args = Environment.GetCommandLineArgs()

            '设置operate类静态audioRecorder
            Operate.audioRecorder = Me.asr
            Operate.Pic = Me.pic


            If (args.Length >= 4) Then
                _recordingArgs = RecordingArgs.parseArgs(args(1))
                _parentWindowArgs = ParentWindowArgs.parseArgs(args(2))
                _spectrumArgs = SpectrumArgs.parseArgs(args(3))

                ' Set before startRecording so that its 06 or 07 reply can reach the parent.
                WinAPI.parentHandle = _parentWindowArgs.handle

                '开始录音
                Operate.startRecording(_recordingArgs, _spectrumArgs)

                '启动定时器监视主程序是否关闭
                timerMonitor.Start()

            Else
                End
            End If
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Places the form at the top edge, centred horizontally. With a working area 1920 wide and a
    ''' form 300 wide, Left becomes 810.
    ''' </summary>
    Private Sub appShow(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        Me.Top = 0
        Me.Left = (My.Computer.Screen.WorkingArea.Width - Me.Width) / 2

    End Sub

    ''' <summary>
    ''' The form can never be closed normally, so the process ends only through the Kill calls after
    ''' Application.Exit.
    ''' </summary>
    Private Sub appClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Activating or clicking this window hands focus back to the parent.
    ''' </summary>
    Private Sub appActive() Handles MyBase.Activated
        WinAPI.ActivateParentWindow()
    End Sub

    ''' <summary>
    ''' A processID of 0 turns the check off. Otherwise GetProcessById throws once the parent has
    ''' exited, and the catch turns that into Nothing.
    ''' </summary>
    Private Sub timerMonitor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerMonitor.Tick
        Dim ppid As UInteger = _parentWindowArgs.processID
        If (ppid > 0) Then
            Dim pp As Process = Nothing
            Try
                pp = Process.GetProcessById(ppid)
                ' Under Mono an undisposed Process keeps answering for an exited ID.
                pp.Dispose()
            Catch ex As Exception
                pp = Nothing
            End Try

            If (pp Is Nothing) Then
                ' Stopping the timer first keeps another tick from starting the shutdown a second
                ' time.
                timerMonitor.Stop()

                '关闭recorder，清除临时文件
                If (_recordingArgs IsNot Nothing) Then
                    Operate.stopRecording()

                    ' Once the parent is gone the recording is discarded and its file deleted. A
                    ' failed delete is ignored so that shutdown still completes.
                    If (_recordingArgs.file <> "" AndAlso System.IO.File.Exists(_recordingArgs.file)) Then
                        Try
                            System.IO.File.Delete(_recordingArgs.file)
                        Catch ex As Exception

                        End Try

                    End If
                End If


                '关闭程序
                Application.Exit()
                Process.GetCurrentProcess().Kill()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Clicks on the form, the spectrum box or the icon all bring the parent's window to the front.
    ''' </summary>
    Private Sub appClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click, picSpectrum.Click, pic.Click
        WinAPI.ActivateParentWindow()
    End Sub

End Class
