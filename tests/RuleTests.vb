''' <summary>
''' Checks frmMain's argument parsers and colour helpers without showing a form or starting a
''' process. Each parser reads one bar-separated argument and returns Nothing when fields are
''' missing. Recording texts travel as Base64, and colours travel as integers with red in the low
''' byte.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub RecordingArgsDecodeFourFieldsAndRefuseFewer()
        Dim b64 = Function(s As String) frmMain.Tools.Base64.Encoder(s)
        Dim o = frmMain.RecordingArgs.parseArgs(b64("Mic") & "|" & b64("Line") & "|ogg|" & b64("/tmp/a b.ogg"))
        Assert.Equal({"Mic", "Line", "ogg", "/tmp/a b.ogg"}, {o.deviceName, o.channelName, o.format, o.file})
        ' "***" is not valid Base64, yet the parse still succeeds and only the device name comes
        ' back empty.
        Assert.Equal("", frmMain.RecordingArgs.parseArgs("***|" & b64("Line") & "|wav|" & b64("f")).deviceName)
        Assert.Null(frmMain.RecordingArgs.parseArgs(b64("Mic") & "|" & b64("Line") & "|wav"))
    End Sub

    <Fact>
    Public Sub SpectrumArgsTakeAnOptionalBackground()
        Dim o = frmMain.SpectrumArgs.parseArgs("5|80|4")
        Assert.Equal({5, 80, 4}, {CInt(o.handle), o.zoomPerc, o.bandsWidth})
        Assert.Equal(Color.Empty, o.backColor)
        Assert.Equal(Color.FromArgb(255, 0, 0), frmMain.SpectrumArgs.parseArgs("5|80|4|255").backColor)
        Assert.Null(frmMain.SpectrumArgs.parseArgs("5|80"))
    End Sub

    <Fact>
    Public Sub ParentWindowArgsNeedHandleAndProcess()
        Dim o = frmMain.ParentWindowArgs.parseArgs("7|42")
        Assert.Equal({7UI, 42UI}, {o.handle, o.processID})
        Assert.Null(frmMain.ParentWindowArgs.parseArgs("7"))
    End Sub

    <Fact>
    Public Sub ColorRefHasRedInTheLowByte()
        ' 33023 is &H80FF, with red 255 in the low byte, green 128 in the next byte and blue 0
        ' above it.
        Assert.Equal(33023UI, frmMain.Tools.Color2UInteger(Color.FromArgb(255, 128, 0)))
        Assert.Equal(&HF0A0FUI, frmMain.Tools.Color2UInteger(Color.FromArgb(15, 10, 15)))
        Assert.Equal(Color.FromArgb(255, 128, 0), frmMain.Tools.UInteger2Color(33023UI))
    End Sub

    <Fact>
    Public Sub TrimByByteDropsTrailingNulBytes()
        Assert.Equal("Mic", frmMain.Tools.TrimByByte("Mic" & vbNullChar & vbNullChar))
        ' A string made only of NULs trims down to empty.
        Assert.Equal("", frmMain.Tools.TrimByByte(vbNullChar & vbNullChar))
    End Sub

End Class
