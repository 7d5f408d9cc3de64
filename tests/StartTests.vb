''' <summary>The start, its settings errors, and the manual measure through formInput.</summary>
Public Class StartTests
    Inherits Rig

    <Fact>
    Public Sub StartShowsThePixelRowAndTheModes()
        Dim shown = Run("SHOW", "/M")
        ' The 2K row starts at 64 and steps by 160, so 64 + 12 × 160 = 1984; the 4K row below
        ' doubles both, running from 128 to 3968.
        Assert.Contains("PIXEL=64,224,384,544,704,864,1024,1184,1344,1504,1664,1824,1984", shown)
        Assert.Contains("AUTO=MANUAL", shown)
        Assert.Contains("MODE=2K GBR", shown)
        Assert.Contains("PORT=127.0.0.1", shown)
        Assert.Contains("CALIB=False", shown)

        ' Without /M the mode reads AUTO, and the /IP host is shown in upper case.
        shown = Run("SHOW", "/4K /GRB /IP=localhost")
        Assert.Contains("PIXEL=128,448,768,1088,1408,1728,2048,2368,2688,3008,3328,3648,3968", shown)
        Assert.Contains("AUTO=AUTO", shown)
        Assert.Contains("MODE=4K GRB", shown)
        Assert.Contains("PORT=LOCALHOST", shown)
        ' The SHOW host closes the window without measuring, which END.csv records as a user
        ' cancel.
        Assert.Equal({"""ERR""", "999", "User Canceled!!"}, EndCsv())
    End Sub

    <Fact>
    Public Sub AMissingSettingEndsWith002AndAMissingEndCsvWith001()
        Edit("Setting.ini", "PLC=", "NOPLC=")
        Assert.Contains("MESSAGE=002:DC_UNI_ADJ2.ini Read Error!!", Run("SHOW", "/M"))
        Assert.Equal({"""ERR""", "002", "DC_UNI_ADJ2.ini Read Error!!"}, EndCsv())

        ' END.csv is deleted first, so the check below proves that no END.csv is written when its
        ' setting is missing.
        File.Delete(OutFile("END.csv"))
        Edit("DC_UNI_ADJ2.ini", "END.csv=", "NO_END.csv=")
        Assert.Contains("MESSAGE=001:END.csv Setting Error!!", Run("SHOW", "/M"))
        Assert.False(File.Exists(OutFile("END.csv")))

        ' a missing first numbered key reads as the error marker
        Edit("DC_UNI_ADJ2.ini", "P1=64", "X1=64")
        Assert.Equal({CHR_ERROR}, GetMyIniKeyNum(Path.Combine(Dir, "DC_UNI_ADJ2.ini"), "Pixel", "P"))
    End Sub

    <Fact>
    Public Sub ManualMeasureTakesTheFourColoursThroughFormInputAndSaves()
        Dim shown = Run("MANUAL", "/M")
        ' The bad x entry at position 5 keeps the RED dialog open until the host fills it again
        ' and clicks OK, so GREEN comes only after the error message.
        Assert.Contains("INPUT=RED" & vbLf & "MESSAGE=Input Error!! x No.5" & vbLf & "INPUT=GREEN" & vbLf & "INPUT=BLUE" & vbLf & "INPUT=WHITE", shown)
        Assert.Equal(2048 + 2, File.ReadAllLines(OutFile("GAIN.csv")).Length)
        Assert.Equal({"Pixcel,Gain,,", ",G,B,R"}, File.ReadAllLines(OutFile("GAIN.csv")).Take(2).Select(Function(l) l.TrimStart(ChrW(&HFEFF))))
        CheckGains(2048, "GBR")
        ' the entries of position 5 for red, as the host typed them
        Assert.Equal(197.0F, LogRow("measure_brtR")(5))
        Assert.Equal({"""OK""", "", ""}, EndCsv())

        ' without a channel order the window starts, and SAVE writes no gains
        File.Delete(OutFile("GAIN.csv"))
        Edit("DC_UNI_ADJ2.ini", "RGB_MODE=", "NO_RGB_MODE=")
        ' The failure shows up as status 007, with genCSV's exception text in the info label.
        Assert.Contains("STATUS=ERR:007" & vbLf & "INFO=ERR:genCSV Except.:No RGB_MODE", Run("MANUAL", "/M"))
        Assert.False(File.Exists(OutFile("GAIN.csv")))
    End Sub
End Class
