''' <summary>
''' Exchanges binary commands with a device over one TCP connection. ComOpen_PJ connects to
''' pIPAddress and pLan_Port. sendCmd_PJ then turns a space-separated hex string into bytes, writes
''' them through SendCommand_PJ, reads a fixed-length acknowledgement through GetResponce_PJ and
''' compares it with an expected pattern. The socket and its stream are module state shared by all
''' calls, so ComOpen_PJ must succeed first; errors go to pErrorCode and pErrorCmmt rather than
''' being thrown.
''' </summary>
Module MDL_COMM_PJ

    Private objSck As System.Net.Sockets.TcpClient
    Private objStm As System.Net.Sockets.NetworkStream
    Public pIPAddress As String
    Public pLan_Port As Integer
    Public IsPJCommRunning
    ''' <summary>
    ''' Used as tout for both send and receive, giving a 10000 ms write timeout and a 10 s receive
    ''' wait.
    ''' </summary>
    Public Const fTimeOut As Integer = 5

    Public Function ComOpen_PJ() As Boolean
        Try
            ' A new client is created on every open, so each call starts a fresh connection.
            objSck = New System.Net.Sockets.TcpClient
            objSck.Connect(pIPAddress, pLan_Port)
            objStm = objSck.GetStream
            IsPJCommRunning = True
            Return True
        Catch ex As Exception
            objSck.Close()
            pErrorCode = "100"
            pErrorCmmt = "Socket Open Error!!"
            Return False
        End Try
    End Function

    Public Sub ComClose_PJ()
        Try
            objStm.Close()
            objSck.Close()
        Catch ex As Exception
        Finally
            IsPJCommRunning = False
        End Try
    End Sub

    Public Function SendCommand_PJ(ByRef buf() As Byte, ByRef tout As Single) As Boolean
        Try
            ' tout is in seconds and becomes tout × 2000 ms; fTimeOut of 5 gives 10000 ms.
            objStm.WriteTimeout = CInt(tout * 2000)
            objStm.Write(buf, 0, buf.Length)
            Return True
        Catch ex As Exception
            pErrorCode = "104"
            pErrorCmmt = "SendCommand_PJ Except.:" & ex.Message
            Return False
        End Try
    End Function

    Public Function GetResponce_PJ(ByRef ilen As Short, ByRef tout As Single, ByRef Rcvbuf() As Byte) As Boolean
        Dim lTimePast As TimeSpan
        Dim lTimeCheck As DateTime

        Try

            lTimeCheck = Date.Now

            Do
                ' Reads only once the whole expected count is waiting, polling for up to twice
                ' tout seconds.
                If objSck.Available >= ilen Then
                    objStm.Read(Rcvbuf, 0, ilen)
                    Return True
                End If
                Application.DoEvents()
                lTimePast = Date.Now.Subtract(lTimeCheck)

            Loop While lTimePast.TotalSeconds < tout * 2
            ' On timeout, nothing received is reported as 102; a partial reply is read out of the
            ' socket into Rcvbuf and reported as 103.
            If objSck.Available = 0 Then
                pErrorCode = "102"
                pErrorCmmt = "No Response!!"
            Else
                objStm.Read(Rcvbuf, 0, objSck.Available)
                pErrorCode = "103"
                pErrorCmmt = "Receive TimeOut"
            End If
            Return False
        Catch ex As Exception
            pErrorCode = "105"
            pErrorCmmt = "GetResponce_PJ Except.:" & ex.Message
            Return False
        End Try
    End Function

    Public Function sendCmd_PJ(ByVal cmd_ As String, ByVal ack_ As String, Optional ByRef ret_() As Byte = Nothing) As Boolean

        Dim strSendCommands As String()
        Dim lCheckSum As Double
        Dim SendCommands() As Byte
        Dim ilen As Short
        Dim i As Integer

        Try

            lCheckSum = 0

            strSendCommands = cmd_.Split(" ")
            ReDim SendCommands(strSendCommands.Length - 1)

            ' Every token but the last is parsed as a hex byte and summed. A last token of "CKS"
            ' is replaced by that sum mod 256, so "02 10 CKS" sends 02 10 12.
            For i = 0 To strSendCommands.Length - 2
                SendCommands(i) = CType("&H" & strSendCommands(i), Byte)
                lCheckSum = lCheckSum + SendCommands(i)
            Next
            If strSendCommands(strSendCommands.Length - 1).ToUpper = "CKS" Then
                strSendCommands(strSendCommands.Length - 1) = CByte(lCheckSum Mod 256).ToString("X02")
            End If
            SendCommands(strSendCommands.Length - 1) = CType("&H" & strSendCommands(strSendCommands.Length - 1), Byte)

            If SendCommand_PJ(SendCommands, fTimeOut) = False Then
                Return False
            Else

                ' The ack pattern fixes how many bytes are awaited: one per space-separated token.
                strSendCommands = ack_.Split(" ")

                ReDim SendCommands(strSendCommands.Length - 1)
                ilen = SendCommands.Length

                If GetResponce_PJ(ilen, fTimeOut, SendCommands) = False Then
                    Return False
                Else

                    For i = 0 To strSendCommands.Length - 1
                        ' An "XX" token matches any byte; every other token must equal the
                        ' received byte at its position.
                        If strSendCommands(i).ToUpper <> "XX" Then
                            If SendCommands(i) <> CType("&H" & strSendCommands(i), Byte) Then
                                pErrorCode = "106"
                                pErrorCmmt = "Ack Data is incorrect!!"
                                Return False
                            End If
                        End If
                    Next

                    ' The received bytes are handed back only when the caller passes an array; if
                    ' ret_ is omitted, they are dropped.
                    If ret_ IsNot Nothing Then
                        ReDim ret_(SendCommands.Length - 1)
                        ret_ = SendCommands
                    End If

                    Return True
                End If
            End If

        Catch ex As Exception
            pErrorCode = "101"
            pErrorCmmt = "sendCmd_PJ Except.:" & ex.Message
            Return False
        End Try

    End Function

End Module
