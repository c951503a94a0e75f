' The start, the start without arguments and the host watch run SelbeLix.exe as a child process, as the
' host starts it. The other tests deliver the host's WM_COPYDATA messages into a frmMain's WndProc, since
' Mono has no cross-process messages.
Public Class ProgramTests

    ''' <summary>
    ''' HostedForm subclasses frmMain only so a test can call the protected WndProc. Deliver wraps a
    ''' text in the same COPYDATASTRUCT that a WM_COPYDATA sender would pass.
    ''' </summary>
    Private Class HostedForm
        Inherits frmMain

        Public Sub Deliver(ByVal text As String)
            ' cbData is the character count plus one, which leaves room for a terminating NUL
            ' after the text.
            Dim cd As New WinAPI.COPYDATASTRUCT With {.lpData = text, .cbData = text.Length + 1}
            ' The structure is copied into unmanaged memory because a Message carries it only as a
            ' pointer in LParam. The block is freed once WndProc has returned, so the handler has
            ' to read the data before it returns.
            Dim p = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(cd))
            Try
                Runtime.InteropServices.Marshal.StructureToPtr(cd, p, False)
                ' WndProc runs directly on the test thread, so the message is handled before
                ' Deliver returns and the next assertion already sees its effect.
                WndProc(Message.Create(Handle, WinAPI.WM_COPYDATA, IntPtr.Zero, p))
            Finally
                Runtime.InteropServices.Marshal.FreeHGlobal(p)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Builds the recording argument in the four-field form device|channel|format|file. The device
    ''' and the file are Base64, the format is plain, and the channel field is left empty between
    ''' the two bars.
    ''' </summary>
    Private Shared Function RecordingArgument(ByVal device As String, ByVal format As String, ByVal file As String) As String
        Return frmMain.Tools.Base64.Encoder(device) & "||" & format & "|" & frmMain.Tools.Base64.Encoder(file)
    End Function

    ''' <summary>
    ''' A fresh GUID name in the temp folder keeps tests apart. No file exists at this path until
    ''' the recorder creates one.
    ''' </summary>
    Private Shared Function NewFile() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")
    End Function

    ''' <summary>
    ''' Runs SelbeLix.exe from the test output folder under mono, wrapping each argument in quotes
    ''' so that paths with spaces stay one argument.
    ''' </summary>
    Private Shared Function StartRecorder(ParamArray args As String()) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SelbeLix.exe")
        Return Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to 30 seconds and then returns the condition's last value. A
    ''' timeout therefore fails the Assert instead of throwing.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not condition() AndAlso clock.Elapsed.TotalSeconds < 30
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function

    ' A shown frmMain (its Load joins the recorder to Operate) that records as args say. Load reads
    ' the runner's command line, so the runner is given three arguments or more (see README.md).
    Private Shared Function RecordingForm(ByVal args As frmMain.RecordingArgs) As HostedForm
        Dim form As New HostedForm()
        form.Show()
        ' "0|100|3" gives spectrum handle 0, zoom 100 % and band width 3, with no background
        ' colour field.
        frmMain.Operate.startRecording(args, frmMain.SpectrumArgs.parseArgs("0|100|3"))
        Return form
    End Function

    Private Shared Function MicrophoneArgs() As frmMain.RecordingArgs
        ' The name matches the stub's first input device.
        Return frmMain.RecordingArgs.parseArgs(RecordingArgument("Stand-in Microphone", "wav", NewFile()))
    End Function

    ''' <summary>
    ''' Loads an icon from the output folder. The tests compare only its size with the shown image,
    ''' not its pixels.
    ''' </summary>
    Private Shared Function Icon(ByVal file As String) As Bitmap
        Return New Bitmap(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file))
    End Function

    <Fact>
    Public Sub StartedWithTheThreeArgumentsItRecordsIntoTheFile()
        Dim file = NewFile()
        ' "0|0" passes parent window handle 0 and process 0. "0|100|3|255" adds a spectrum
        ' background of 255, which is red because red sits in the low byte.
        Using recorder = StartRecorder(RecordingArgument("Stand-in Line Input", "wav", file), "0|0", "0|100|3|255")
            Try
                Assert.True(WaitFor(Function() IO.File.Exists(file)))
                ' The recorder must still be running once the file exists. Finally kills it and
                ' removes the file whatever the outcome.
                Assert.False(recorder.HasExited)
            Finally
                recorder.Kill()
                IO.File.Delete(file)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StartedWithoutArgumentsItEndsAtOnce()
        Using recorder = StartRecorder()
            ' Without the arguments the process must exit on its own within 30 seconds.
            Assert.True(recorder.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub WhenTheHostIsGoneItEndsAndDeletesThePartialFile()
        Dim file = NewFile()
        ' A sleep process plays the host, and its id goes in as the parent process id, so killing
        ' it is what the recorder must notice.
        Using host = Process.Start("sleep", "60"), recorder = StartRecorder(RecordingArgument("Stand-in Microphone", "mp3", file), "0|" & host.Id, "0|100|3")
            Assert.True(WaitFor(Function() IO.File.Exists(file)))
            ' The pause keeps the host's exit apart from the moment the recording starts, so the
            ' host dies while the recording is under way.
            Threading.Thread.Sleep(1500)
            host.Kill()
            host.WaitForExit()
            Try
                Assert.True(recorder.WaitForExit(30000))
                Assert.False(IO.File.Exists(file))
            Finally
                If (Not recorder.HasExited) Then recorder.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StartPicksTheDeviceByNameAndTheEncoderByFormat()
        Dim args = frmMain.RecordingArgs.parseArgs(RecordingArgument("Stand-in Line Input", "aac", NewFile()))
        Using form = RecordingForm(args)
            Assert.Equal(1, args.deviceID)
            Assert.Equal(enumEncodingFormats.FORMAT_MP4, frmMain.Operate.audioRecorder.EncodeFormatForRecording)
        End Using
    End Sub

    <Fact>
    Public Sub PauseAndResumeTurnTheIconAndStopEndsAPausedRecording()
        Using form = RecordingForm(MicrophoneArgs())
            Dim recorder = frmMain.Operate.audioRecorder
            form.Deliver(frmMain.MessageType.msgPauseRecording)
            Assert.Equal(enumRecorderStates.REC_PAUSED, recorder.Status)
            Assert.Equal(Icon("microphonePaused.png").Size, frmMain.Operate.Pic.Image.Size)
            form.Deliver(frmMain.MessageType.msgResumeRecording)
            Assert.Equal(enumRecorderStates.REC_RECORDING, recorder.Status)
            Assert.Equal(Icon("microphone.png").Size, frmMain.Operate.Pic.Image.Size)
            form.Deliver(frmMain.MessageType.msgPauseRecording)
            ' Pausing just before the stop checks that Stop also ends a paused recording, not only
            ' a running one.
            form.Deliver(frmMain.MessageType.msgStopRecording)
            Assert.Equal(enumRecorderStates.REC_STOPPED, recorder.Status)
        End Using
    End Sub

    <Fact>
    Public Sub StopLeavesTheFinishedRecordingInTheFile()
        ' The RecordingStopped handler, which ends the process, waits for a message loop; none runs here.
        Dim args = MicrophoneArgs()
        Using form = RecordingForm(args)
            ' At the stub's rates, 200 ms gives 200 × 44100 \ 1000 = 8820 frames × 4 bytes = 35280
            ' data bytes, and 176400 \ 5 in the last assertion is also 35280.
            Threading.Thread.Sleep(200)
            form.Deliver(frmMain.MessageType.msgStopRecording)
            Assert.Equal(enumRecorderStates.REC_STOPPED, frmMain.Operate.audioRecorder.Status)
            Dim wav = IO.File.ReadAllBytes(args.file)
            Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
            ' Bytes 40 to 43 hold the data chunk size, which must equal the file length minus the
            ' 44-byte header.
            Assert.Equal(wav.Length - 44, BitConverter.ToInt32(wav, 40))
            Assert.True(wav.Length - 44 >= 176400 \ 5)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundMessageChangesTheSpectrumUnlessNotNumeric()
        Using form = RecordingForm(MicrophoneArgs())
            ' The text after the message prefix is read as a colour integer with red in the low
            ' byte, so 255 is pure red. "blue" is not a number and leaves the colour unchanged.
            form.Deliver(frmMain.MessageType.msgChangeSpectrumBackColor & "255")
            Assert.Equal(Color.FromArgb(255, 0, 0), frmMain.Operate.audioRecorder.DisplaySpectrum.ColorBackground)
            form.Deliver(frmMain.MessageType.msgChangeSpectrumBackColor & "blue")
            Assert.Equal(Color.FromArgb(255, 0, 0), frmMain.Operate.audioRecorder.DisplaySpectrum.ColorBackground)
        End Using
    End Sub

End Class
