Imports System.IO.Ports
Module MDL_COMM_PLC
    Public pPLC_Port As String
    ''' <summary>
    ''' All PLC routines share this one port of the main form.
    ''' </summary>
    Private PLC_Serial As System.IO.Ports.SerialPort = formMain.SerialPort2


    'PLC Comm Open
    Public Function ComOpen_PLC() As Boolean
        Try
            If PLC_Serial.IsOpen = True Then
                PLC_Serial.Close()
            End If
            ' Modbus ASCII: 9600 baud, 7 data bits, even parity, one stop bit.
            PLC_Serial.BaudRate = 9600
            PLC_Serial.Parity = Parity.Even
            PLC_Serial.DataBits = 7
            PLC_Serial.StopBits = StopBits.One
            PLC_Serial.PortName = pPLC_Port
            PLC_Serial.WriteTimeout = 10000
            PLC_Serial.ReadTimeout = 10000

            PLC_Serial.Open()
            Return True

        Catch ex As Exception
            pErrorCode = "320"
            pErrorCmmt = "PLC Comm Open Error!!"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The LRC is the two's complement of the sum of the body's bytes (two hex digits each),
    ''' written as two uppercase hex digits. Example: "01010B200001" gives "D2".
    ''' </summary>
    Public Function LRC_Append(ByVal Command As String) As String
        Dim sum As Integer = 0

        For i As Integer = 1 To Len(Command) - 1 Step 2
            sum = sum + CInt("&H" & Mid(Command, i, 2))
        Next i

        LRC_Append = Command & ((256 - (sum And &HFF)) And &HFF).ToString("X02")
    End Function

    'Send Command to PLC And Receive Response
    ''' <summary>
    ''' Sends ":" + command + LRC + CR LF and waits for at least len_ bytes. strRcvCommand gets the
    ''' reply body without ":", LRC and CR LF.
    ''' </summary>
    Public Function CmdSend_PLC(ByVal strSndCommand As String, ByRef strRcvCommand As String, Optional ByVal len_ As Integer = 0, Optional ByVal tout As Double = 3.0) As Boolean
        Dim lTimePast As TimeSpan
        Dim lTimeCheck As DateTime
        Dim dBuf() As Byte
        Dim retcmd As String

        Try
            ' Leftover input is discarded so it cannot be taken as part of this reply.
            If PLC_Serial.BytesToRead > 0 Then
                PLC_Serial.DiscardInBuffer()
            End If

            dBuf = System.Text.Encoding.ASCII.GetBytes(":" & LRC_Append(strSndCommand) & vbCrLf)
            lTimeCheck = Date.Now
            PLC_Serial.Write(dBuf, 0, dBuf.Length)

            Do
                Application.DoEvents()
                lTimePast = Date.Now.Subtract(lTimeCheck)
                If lTimePast.TotalSeconds > tout Then
                    pErrorCode = "322"
                    pErrorCmmt = "PLC Send TimeOut!!"
                    Return False
                End If
            Loop While PLC_Serial.BytesToWrite <> 0

            If len_ > 0 Then
                lTimeCheck = Date.Now
                Do
                    Application.DoEvents()
                    lTimePast = Date.Now.Subtract(lTimeCheck)
                    If lTimePast.TotalSeconds > tout Then
                        pErrorCode = "323"
                        If PLC_Serial.BytesToRead = 0 Then
                            pErrorCmmt = "PLC No Response!!"
                        Else
                            pErrorCmmt = "PLC Receive TimeOut"
                        End If
                        Return False
                    End If
                Loop While PLC_Serial.BytesToRead < len_

                ' The extra 0.2 s lets trailing bytes arrive.
                waitloop(0.2)
                Dim RcvBuf(PLC_Serial.BytesToRead - 1) As Byte
                PLC_Serial.Read(RcvBuf, 0, RcvBuf.Length)
                retcmd = System.Text.Encoding.ASCII.GetString(RcvBuf)

                ' The whole frame is rebuilt from its body and compared, so a wrong LRC or any
                ' extra byte fails.
                strRcvCommand = Mid(retcmd, 2, Len(retcmd) - 5)
                If retcmd <> ":" & LRC_Append(strRcvCommand) & vbCrLf Then
                    pErrorCode = "325"
                    pErrorCmmt = "PLC Receive LRC Error"
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            pErrorCode = "326"
            pErrorCmmt = "CmdSend_PLC Except.:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' strRcvCommand is the reply body: 2-digit address, 2-digit function code, then data.
    ''' Function 01 checks the coil byte, 06 the written value and 03 the reached position (the
    ''' second register) against value.
    ''' </summary>
    Public Function ErrCheck_PLC(ByVal strRcvCommand As String, ByVal func_ As String, ByVal value As Integer) As Boolean

        If Mid(strRcvCommand, 3, 2) = (CInt("&H" & func_) + &H80).ToString("X02") Then
            pErrorCode = "327"
            pErrorCmmt = "PLC EXCEPTION CODE " & Mid(strRcvCommand, 5, 2)
            Return False

        ElseIf Mid(strRcvCommand, 3, 2) <> func_ Then
            pErrorCode = "328"
            pErrorCmmt = "PLC FUNCTION ERROR"
            Return False

        ElseIf func_ = "01" AndAlso CInt("&H" & Mid(strRcvCommand, 7, 2)) <> value Then
            pErrorCode = "329"
            pErrorCmmt = "PLC NOT READY"
            Return False

        ElseIf func_ = "06" AndAlso CInt("&H" & Mid(strRcvCommand, 9, 4)) <> value Then
            pErrorCode = "329"
            pErrorCmmt = "PLC WRITE ERROR"
            Return False

        ElseIf func_ = "03" AndAlso CInt("&H" & Mid(strRcvCommand, 11, 4)) <> value Then
            pErrorCode = "324"
            pErrorCmmt = "PLC POSITION ERROR"
            Return False

        End If
        pErrorCode = ""
        pErrorCmmt = ""
        Return True
    End Function

End Module
