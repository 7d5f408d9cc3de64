' Drives a serial instrument through one shared SerialPort. ComOpen_CL200 configures and opens the
' port. CmdSend_CL200 frames a command with a block check and sends it through SendCommand_CL200;
' when a reply length is given, it reads the reply with GetResponce_CL200 and verifies its check.
' ErrCheck inspects status characters of a reply. ComOpen_CL200 must succeed before any send, and
' failures are not thrown: each routine returns False and leaves a code and message in pErrorCode
' and pErrorCmmt.
Imports System.IO.Ports
Module MDL_COMM_CL200A
    Public pCL200_Port As String
    Public IsCL200CommRunning
    ''' <summary>
    ''' Refers to the SerialPort object owned by formMain, so settings made here apply to the form's
    ''' port as well.
    ''' </summary>
    Private CL200_Serial As System.IO.Ports.SerialPort = formMain.SerialPort1


    'CL200A Comm Open
    Public Function ComOpen_CL200() As Boolean
        Try
            ' Closing first lets the settings below take effect on reopen, for example after
            ' pCL200_Port changes.
            If CL200_Serial.IsOpen = True Then
                CL200_Serial.Close()
            End If
            ' Line settings are 9600 baud, 7 data bits, even parity and one stop bit; pCL200_Port
            ' must be set before this call.
            CL200_Serial.BaudRate = 9600
            CL200_Serial.Parity = Parity.Even
            CL200_Serial.DataBits = 7
            CL200_Serial.StopBits = StopBits.One
            CL200_Serial.PortName = pCL200_Port
            CL200_Serial.WriteTimeout = 10000
            CL200_Serial.ReadTimeout = 10000

            CL200_Serial.Open()
            IsCL200CommRunning = True
            Return True

        Catch ex As Exception
            pErrorCode = "300"
            pErrorCmmt = "CL200 Comm Open Error!!"
            IsCL200CommRunning = False
            Return False
        End Try
    End Function

    'CL200 Comm Close
    Public Sub ComClose_CL200()
        Try
            If CL200_Serial.IsOpen = True Then
                CL200_Serial.Close()
            End If
        Catch ex As Exception
        Finally
            IsCL200CommRunning = False
        End Try
    End Sub

    'Send Command to CL200
    Public Function SendCommand_CL200(ByVal buf As String, Optional ByVal tout As Double = 3.0) As Boolean
        Dim lTimePast As TimeSpan
        Dim lTimeCheck As DateTime
        Dim dBuf() As Byte
        Dim Rcv As Integer
        Dim RcvBuf() As Byte

        Try

            Rcv = CL200_Serial.BytesToRead()

            ' Bytes left over from an earlier exchange are read and dropped so the next reply is
            ' not mixed with them.
            If Rcv > 0 Then
                ReDim RcvBuf(Rcv)
                CL200_Serial.Read(RcvBuf, 0, Rcv)
            End If

            ReDim dBuf(buf.Length - 1)
            For i As Integer = 0 To dBuf.Length - 1
                ' Each character becomes one byte through its character code, so the command is
                ' expected to be single-byte text.
                dBuf(i) = Asc(Mid(buf, i + 1, 1))
            Next i

            lTimeCheck = Date.Now

            CL200_Serial.Write(dBuf, 0, dBuf.Length)

            ' Waits for the output buffer to empty while DoEvents keeps the UI alive; if tout
            ' seconds (3 by default) pass first, the send is reported as timed out.
            Do
                Application.DoEvents()
                lTimePast = Date.Now.Subtract(lTimeCheck)
                If lTimePast.TotalSeconds > tout Then
                    pErrorCode = "330"
                    pErrorCmmt = "CL-200 Send TimeOut!!"
                    Return False
                End If
            Loop While CL200_Serial.BytesToWrite <> 0

            Return True

        Catch ex As Exception
            pErrorCode = "331"
            pErrorCmmt = "SendCommand_CL200 Except.:" & ex.Message
            Return False
        End Try
    End Function

    ' Get Response
    Public Function GetResponce_CL200(ByRef ret As String, Optional ByVal tout As Double = 3.0, Optional ByVal len_ As Integer = 10) As Boolean
        Dim lTimePast As TimeSpan
        Dim lTimeCheck As DateTime
        Dim rcvlen As Short

        Try

            lTimeCheck = Date.Now

            Do
                Application.DoEvents()
                lTimePast = Date.Now.Subtract(lTimeCheck)

                ' On timeout, an empty input buffer means no reply at all (332), while some bytes
                ' mean a partial reply (333).
                If lTimePast.TotalSeconds > tout Then
                    rcvlen = CShort(CL200_Serial.BytesToRead())
                    If rcvlen = 0 Then
                        pErrorCode = "332"
                        pErrorCmmt = "CL200 No Response!!"
                        Return False
                    Else
                        pErrorCode = "333"
                        pErrorCmmt = "CL200 Receive TimeOut"
                        Return False
                    End If
                End If
            Loop While CL200_Serial.BytesToRead < len_

            ' Once len_ bytes have arrived, a further 0.2 s pause lets trailing bytes land, so the
            ' whole reply is taken in one read.
            waitloop(0.2)

            Dim RcvBuf(CL200_Serial.BytesToRead - 1) As Byte
            CL200_Serial.Read(RcvBuf, 0, RcvBuf.Length)
            ret = ""
            For i As Integer = 0 To RcvBuf.Length - 1
                ret = ret & Chr(RcvBuf(i))
            Next i

            Return True
        Catch ex As Exception
            pErrorCode = "334"
            pErrorCmmt = "GetResponce_CL200 Except.:" & ex.Message
            Return False
        End Try
    End Function


    'Send Command And Receive Response
    Public Function CmdSend_CL200(ByVal strSndCommand As String, ByRef strRcvCommand As String, Optional ByVal len_ As Integer = 0) As Boolean
        Dim strTmpCommand As String
        Dim strSendCommand As String
        Dim retcmd As String

        Try

            strTmpCommand = BCC_Append(strSndCommand)
            ' The outgoing frame is STX, the command, ETX, two hex BCC digits, then CR LF.
            strSendCommand = Chr(&H2) & strTmpCommand & vbCrLf

            If Not SendCommand_CL200(strSendCommand) Then Return False

            ' With len_ at 0 (the default), only the send happens and strRcvCommand is left
            ' untouched.
            If len_ > 0 Then
                retcmd = ""
                If Not GetResponce_CL200(retcmd, , len_) Then Return False
                ' Takes the text between the leading STX and the first ETX. If no ETX arrived,
                ' Left gets a negative length and throws, which ends in code 336.
                strRcvCommand = Mid(Left(retcmd, InStr(1, retcmd, Chr(&H3)) - 1), 2)
                strTmpCommand = BCC_Append(strRcvCommand)

                ' Rebuilding the frame from the extracted text and comparing it with the whole
                ' reply checks the BCC and the framing in one step.
                If retcmd <> Chr(&H2) & strTmpCommand & vbCrLf Then
                    pErrorCode = "335"
                    pErrorCmmt = "Receive BCC Error"
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            pErrorCode = "336"
            pErrorCmmt = "CmdSend_CL200 Except.:" & ex.Message
            Return False
        End Try
    End Function

    Public Function BCC_Append(ByVal Command As String) As String
        Dim BccArea As String
        Dim BccVal As Long
        Dim i As Integer

        ' The XOR covers every command character plus the ETX. For example, "AB" gives 0x41 xor
        ' 0x42 xor 0x03 = 0x00, so the result is "AB", ETX, "00".
        BccArea = Command & Chr(&H3)
        BccVal = 0
        For i = 1 To Len(BccArea)
            BccVal = BccVal Xor Asc(Mid(BccArea, i, 1))
        Next i

        BCC_Append = BccArea & BccVal.ToString("X02")

    End Function

    ''' <summary>
    ''' Checks run in order and the first match wins: for cmmd_ "02", characters 8 and then 7 are
    ''' tested before character 6. Positions are 1-based. A space at position 6 clears the error
    ''' globals, and any unlisted character also returns True.
    ''' </summary>
    Public Function ErrCheck(ByVal strRcvCommand As String, ByVal cmmd_ As String) As Boolean

        'Err_Status Byte #1
        If cmmd_ = "02" And Mid(strRcvCommand, 8, 1) = "1" Then
            pErrorCode = "321"
            pErrorCmmt = "BATTERY OUT"
            Return False

        ElseIf cmmd_ = "02" And Mid(strRcvCommand, 7, 1) = "0" Then
            pErrorCode = "310"
            pErrorCmmt = "RANGE INFORMATION UNCERTAINTY"
            Return False

        ElseIf cmmd_ = "02" And Mid(strRcvCommand, 7, 1) = "6" Then
            pErrorCode = "316"
            pErrorCmmt = "OUT OF RANGE"
            Return False

            'Err_Status Byte #2
        ElseIf Mid(strRcvCommand, 6, 1) = " " Then
            pErrorCode = ""
            pErrorCmmt = ""
        ElseIf Mid(strRcvCommand, 6, 1) = "1" Then
            pErrorCode = "301"
            pErrorCmmt = "POWER OF SENSOR WAS OFF."
            Return False

        ElseIf Mid(strRcvCommand, 6, 1) = "2" Then
            pErrorCode = "302"
            pErrorCmmt = "EE-PROM ERROR"
            Return False

        ElseIf Mid(strRcvCommand, 6, 1) = "3" Then
            pErrorCode = "303"
            pErrorCmmt = "EE-PROM ERROR"
            Return False

        ElseIf cmmd_ = "40" And Mid(strRcvCommand, 6, 1) = "4" Then
            pErrorCode = "304"
            pErrorCmmt = "EXT ERROR"
            Return False

        ElseIf cmmd_ = "02" And Mid(strRcvCommand, 6, 1) = "5" Then
            pErrorCode = "305"
            pErrorCmmt = "MEASUREMENT OVER"
            Return False

        ElseIf cmmd_ = "02" And Mid(strRcvCommand, 6, 1) = "6" Then
            pErrorCode = "306"
            pErrorCmmt = "LUMINANCE UNDER"
            Return False

        End If
        Return True
    End Function

End Module
