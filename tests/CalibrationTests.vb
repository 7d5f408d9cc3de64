''' <summary>The calibration: formInfo's prompts, the 009 retry, the calibration ini, Cancel.</summary>
Public Class CalibrationTests
    Inherits Rig

    Public Sub New()
        StartBench()
    End Sub

    Private Function Ini(section As String, key As String) As String
        Return GetMyIniParam(OutFile("CALIB.ini"), section, key)
    End Function

    <Fact>
    Public Sub CalibrationAsksEachPositionRetriesAnOffReadingAndWritesTheIni()
        ' The calibration waits through fifteen prompts, so it gets 600 s instead of Run's default
        ' 300.
        Dim shown = Run("CALIB", "/CALIB", 600)
        Dim prompts = shown.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("PROMPT=")).ToArray()
        ' the reference, 13 positions, and position 3 once more after the 009 retry
        Assert.Equal(15, prompts.Length)
        Assert.EndsWith("REFERENCE position", prompts(0))
        ' Index 0 is the reference and index k+1 is position k, so position 3 is index 4 and its
        ' retry index 5, which pushes position 12 to index 14.
        Assert.EndsWith("No.3", prompts(4))
        Assert.EndsWith("No.3", prompts(5))
        Assert.EndsWith("No.12", prompts(14))
        ' Say turns the message's line break into a space, so the Replace puts it back before
        ' matching.
        Assert.Contains("MESSAGE=009:CL-200A Brhitness Error!!" & vbCrLf & "RETRY NOW ?", shown.Replace(" RETRY", vbCrLf & "RETRY"))
        Assert.Equal({"""OK""", "", ""}, EndCsv())

        ' Comparing the year against Date.Now checks that the calibration stamps the current date.
        Assert.Equal(Date.Now.ToString("yyyy"), Ini("CalibDate", "Y"))
        Assert.Matches("^\d\d:\d\d:\d\d$", Ini("CalibDate", "TIME"))
        ' head 06 stays at the centre, where the bench's red is 200, green 600 and blue 60
        For p As Integer = 1 To 13
            Assert.InRange(CInt(Ini("Meas_R", "P" & p)), 198, 202)
            Assert.InRange(CInt(Ini("Meas_G", "P" & p)), 594, 606)
            Assert.InRange(CInt(Ini("Meas_B", "P" & p)), 59, 61)
            ' Coef_G is the green of the middle position (P7 of P1 to P13) divided by this
            ' position's green, compared to four decimals.
            Assert.Equal(CSng(Ini("Meas_G", "P7")) / CSng(Ini("Meas_G", "P" & p)), CSng(Ini("Coef_G", "P" & p)), 4)
        Next
    End Sub

    <Fact>
    Public Sub CancelInFormInfoGives999()
        Dim shown = Run("CALIBCANCEL", "/CALIB")
        Assert.Contains("PROMPT=", shown)
        ' Cancel on the first prompt ends the run with code 999.
        Assert.Equal({"""ERR""", "999", "User Canceled!!"}, EndCsv())
    End Sub
End Class
