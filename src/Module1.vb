''' <summary>
''' Holds shared helpers for the application. It reads and writes INI settings through the Win32
''' private-profile API, provides a delay that keeps the UI responsive, resolves relative paths
''' against the executable's folder and writes a small end-status file. It also holds the pErrorCode
''' and pErrorCmmt globals that the communication modules fill on failure. CHR_ERROR marks a failed
''' INI read or write.
''' </summary>
Module Module1

    Public Const CHR_ERROR As String = "_ERR_"

    Public Declare Function GetPrivateProfileString Lib "Kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "Kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, _
ByVal lpKeyName As String, _
ByVal lpString As String, _
ByVal lpFileName As String) As Integer

    Public pErrorCode As String
    Public pErrorCmmt As String
    Public pEND_CSV As String

    ''' <summary>
    ''' A missing key comes back as CHR_ERROR because CHR_ERROR is passed as the default. The API
    ''' returns how many characters it copied, and Left cuts off the space padding at that count.
    ''' Quotes are stripped from the file name first.
    ''' </summary>
    Public Function GetMyIniParam(ByVal fname As String, ByVal mSection As String, ByVal mKey As String) As String
        Dim ret As String = New String(" ", 256)
        Dim value As Integer = 0
        fname = fname.Replace("""", "")
        value = GetPrivateProfileString(mSection, mKey, CHR_ERROR, ret, ret.Length, fname)

        Return Left(ret, value)
    End Function

    Public Function SetMyIniParam(ByVal fname As String, ByVal mSection As String, ByVal mKey As String, ByVal mData As String) As String
        ' Returns an empty string on success, and CHR_ERROR when the key is empty or the API
        ' reports failure.
        If mKey = "" Then Return CHR_ERROR
        fname = fname.Replace("""", "")
        ' データをファイルに書きこむ
        If WritePrivateProfileString(mSection, mKey, mData, fname) = 0 Then Return CHR_ERROR

        Return ""
    End Function

    Public Function GetMyIniKeyNum(ByVal fname As String, ByVal mSection As String, ByVal mKeyHeader As String, Optional ByVal StartNum As Integer = 1) As String()
        Dim ret As String = New String(" ", 256)
        Dim value As Integer = 0
        Dim rcvbuf(0) As String
        Dim mKey As String = ""

        Try
            fname = fname.Replace("""", "")
            ' Reads mKeyHeader plus a running number until the first missing key, stopping at
            ' number 1000. For example, with Item1 and Item2 present and Item3 absent, StartNum 1
            ' yields {value1, value2}.
            For num As Integer = StartNum To 1000
                mKey = mKeyHeader & CStr(num)
                value = GetPrivateProfileString(mSection, mKey, CHR_ERROR, ret, ret.Length, fname)
                Dim rret As String = Left(ret, value)
                If rret = CHR_ERROR Then
                    ' Only a missing first key (StartNum) yields CHR_ERROR. For any later number,
                    ' the array read so far is returned.
                    If num = StartNum Then
                        rcvbuf(0) = CHR_ERROR
                        Return rcvbuf
                    Else
                        Exit For
                    End If
                Else
                    ' Grows the array one slot at a time while keeping earlier values, so index 0
                    ' holds the StartNum key.
                    ReDim Preserve rcvbuf(num - StartNum)
                    rcvbuf(num - StartNum) = rret
                End If
            Next
        Catch ex As Exception
            rcvbuf(0) = CHR_ERROR
            Return rcvbuf
        End Try

        Return rcvbuf
    End Function

    ''' <summary>
    ''' Busy-waits while pumping UI messages; a zero or negative time still runs one DoEvents pass.
    ''' </summary>
    Public Sub waitloop(ByVal waitTime As Double)
        Dim lTimePast As TimeSpan
        Dim lTimeCheck As DateTime

        Try
            lTimeCheck = Date.Now
            Do
                Application.DoEvents()
                lTimePast = Date.Now.Subtract(lTimeCheck)
            Loop While lTimePast.TotalSeconds < waitTime
        Catch ex As Exception
        End Try
    End Sub

    Public Function ChangePath(ByVal data As String) As String
        Dim ret As String = data

        If data.StartsWith(".") = False Then
            Return ret
        End If
        ' Only paths beginning with "." reach this point. The current directory is switched to the
        ' executable's folder so the relative part resolves there, and Finally restores it. With
        ' the executable in folder D, ".\data\a.csv" becomes D\data\a.csv; on error, the input
        ' comes back unchanged.
        Dim dircur As String = My.Computer.FileSystem.CurrentDirectory
        Try
            Dim appExe As String = My.Application.Info.DirectoryPath
            My.Computer.FileSystem.CurrentDirectory() = appExe 'CurrentDirectoryを設定
            Dim tmp As String = My.Computer.FileSystem.GetParentPath(data)
            tmp = My.Computer.FileSystem.GetDirectoryInfo(tmp).FullName
            Dim name As String = My.Computer.FileSystem.GetName(data)
            Return tmp & "\" & name
        Catch ex As Exception
            Return data
        Finally
            My.Computer.FileSystem.CurrentDirectory() = dircur 'もとに戻す
        End Try
    End Function

    Public Enum eEND_CSV
        nERR = -1
        nNONE = 0
        nIDLE = 1
        nOK = 2
        nPASS = 3
    End Enum

    ''' <summary>
    ''' Creates the folder of pEND_CSV if needed, and Clear_ deletes the file instead of writing it.
    ''' nERR writes "ERR", the code and the comment on three lines; nOK writes "OK", an empty line
    ''' and the comment; nPASS writes only "PASS". nNONE, nIDLE and any exception return False.
    ''' </summary>
    Public Function END_csv_(Optional ByVal res As eEND_CSV = eEND_CSV.nOK, Optional ByVal code As String = "", Optional ByVal cmmt As String = "", Optional ByVal Clear_ As Boolean = False) As Boolean
        Dim msg As String

        Try
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetParentPath(pEND_CSV)) Then
                My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.GetParentPath(pEND_CSV))
            End If

            If Clear_ Then
                If My.Computer.FileSystem.FileExists(pEND_CSV) Then My.Computer.FileSystem.DeleteFile(pEND_CSV)
                Return True
            End If

            msg = ""
            Select Case res
                Case eEND_CSV.nERR
                    msg = """" & "ERR" & """" & vbCrLf & code & vbCrLf & cmmt
                Case eEND_CSV.nOK
                    msg = """" & "OK" & """" & vbCrLf & vbCrLf & cmmt
                Case eEND_CSV.nPASS
                    msg = """" & "PASS" & """"
                Case Else
                    Return False
            End Select

            ' Overwrites rather than appends, using the system default encoding.
            My.Computer.FileSystem.WriteAllText(pEND_CSV, msg, False, System.Text.Encoding.Default)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
