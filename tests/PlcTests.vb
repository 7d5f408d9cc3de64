''' <summary>ErrCheck_PLC's branches on reply bodies as CmdSend_PLC hands them on.</summary>
Public Class PlcTests

    Private Sub Check(body As String, func As String, value As Integer, ok As Boolean, code As String)
        Assert.Equal(ok, ErrCheck_PLC(body, func, value))
        ' pErrorCode is checked too, because a passing check clears it to empty.
        Assert.Equal(code, pErrorCode)
    End Sub

    <Fact>
    Public Sub ErrCheckPlcChecksFunctionThenValue()
        Check("01010101", "01", 1, True, "")
        Check("01010100", "01", 1, False, "329")
        Check("010610000007", "06", 7, True, "")
        Check("010610000006", "06", 7, False, "329")
        ' For 03, the register right after the byte count 04 is ignored; only the second one,
        ' characters 11 to 14, must equal value.
        Check("0103040007" & "0007", "03", 7, True, "")
        Check("0103040007" & "0006", "03", 7, False, "324")
        ' Here 86 is 06 plus 80 hex, the exception reply, and 03 is its exception code.
        Check("018603", "06", 7, False, "327")
        Check("01030400070007", "06", 7, False, "328")
    End Sub
End Class
