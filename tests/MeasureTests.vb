''' <summary>Measuring with the bench: white pattern, auto measure, one head on the PLC.</summary>
Public Class MeasureTests
    Inherits Rig

    Public Sub New()
        StartBench()
    End Sub

    <Fact>
    Public Sub WhiteShowsTheWhitePatternAndEndsOk()
        Run(Nothing, "/W")
        Assert.StartsWith("pattern W ", Bench("state"))
        Assert.Equal({"""OK""", "", ""}, EndCsv())
    End Sub

    <Fact>
    Public Sub AutoMeasuresSavesAndCloses()
        Run(Nothing, "/A")
        Assert.Equal({"""OK""", "", ""}, EndCsv())
        CheckGains(2048, "GBR")
        ' the bench's white falls off from the centre, so the centre head reads the most
        Dim white = LogRow("measure_brtW")
        Assert.Equal(white.Max(), white(6))
        Assert.InRange(white(6), 850.0F, 870.0F)
        Assert.StartsWith("pattern OFF ", Bench("state"))
    End Sub

    <Fact>
    Public Sub OneHeadOnThePlcStageWaitsForItAndReadsThere()
        ' The stage arrives 7 s after a MOVE: the CONFIRM 5 s after it finds it on the way (324)
        ' and measData_Manual asks again.
        Bench("delay 7")
        Dim shown = Run("CL1WHITE", "/CL1")
        Assert.Contains("RESULT=True", shown)
        Assert.Matches("target 7 reached 7 confirms [2-9]", Bench("state"))
        Dim ev = shown.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("EV=")).Substring(3).Split(","c).Select(Function(v) CSng(v)).ToArray()
        Assert.Equal(13, ev.Length)
        Assert.All(ev, Sub(v) Assert.InRange(v, 855.0F, 865.0F))
    End Sub
End Class

''' <summary>The other calculation, and 4096 columns in G, R, B order.</summary>
Public Class ModeTests
    Inherits Rig

    Public Sub New()
        StartBench()
    End Sub

    <Fact>
    Public Sub Cal1UsesTheBrightnessUniformityGains()
        Run(Nothing, "/A /CAL1")
        Assert.Equal({"""OK""", "", ""}, EndCsv())
        CheckGains(2048, "GBR")
        ' /CAL1 normalises each colour to its brightest position
        Assert.Equal(1.0F, LogRow("normalG").Max())
        Assert.True(LogRow("normalG").Min() < 0.9F)
        Assert.All(LogRow("gainG"), Sub(g) Assert.Equal(1.0F, g))
    End Sub

    <Fact>
    Public Sub FourKWritesGrbGainsFor4096Columns()
        Run(Nothing, "/A /4K /GRB")
        Assert.Equal({"""OK""", "", ""}, EndCsv())
        Assert.Equal(128.0F, LogRow("Pixel")(0))
        CheckGains(4096, "GRB")
    End Sub
End Class

''' <summary>The measuring error paths, each ending in END.csv with its code.</summary>
Public Class MeasureErrorTests
    Inherits Rig

    Public Sub New()
        StartBench()
    End Sub

    Private Sub EndsWith(code As String, shown As String)
        Assert.Contains("STATUS=ERR:" & code, shown)
        Assert.Equal({"""ERR""", code}, EndCsv().Take(2))
    End Sub

    <Fact>
    Public Sub NoProjectorGives100()
        EndsWith("100", Run("AUTO", "/A /IP=127.0.0.2"))
    End Sub

    <Fact>
    Public Sub WrongBccGives335()
        Bench("bcc 100")
        EndsWith("335", Run("AUTO", "/A"))
    End Sub

    <Fact>
    Public Sub HeadStatusErrorGivesItsCode()
        Bench("status 5 1000")
        EndsWith("305", Run("AUTO", "/A"))
    End Sub

    <Fact>
    Public Sub ClosingDuringAutoMeasureCancelsWith999()
        EndsWith("999", Run("CANCEL", "/A"))
    End Sub
End Class
