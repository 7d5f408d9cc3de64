''' <summary>
''' The tests start this exe as "mono DCUNIADJ2.Tests.exe SCRIPT /tokens..." in a copy of the
''' program's folder. It runs DC_UNI_ADJ2 through the program's own entry point, so Command()
''' holds SCRIPT and the tokens (formMain ignores the unknown SCRIPT), and plays the user from a
''' timer: it clicks, answers the dialogs and prints what it sees, one "KEY=value" line each.
''' </summary>
Public Module Host
    Private script As String
    Private ReadOnly done As New HashSet(Of String)
    Private closing As Boolean

    <STAThread>
    Public Sub Main(args As String())
        script = args(0).ToUpper
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, AddressOf Play
        t.Start()
        Global.DC_UNI_ADJ2.My.MyApplication.Main(args)
    End Sub

    ''' <summary>True only the first time for each key, so that each step is taken once.</summary>
    Private Function Once(key As String) As Boolean
        Return done.Add(key)
    End Function

    Private Sub Say(key As String, value As String)
        Console.WriteLine(key & "=" & value.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Sub

    ''' <summary>Clicks from the message loop, not from inside the timer.</summary>
    Private Sub Later(f As Form, act As Action)
        f.BeginInvoke(act)
    End Sub

    Public Sub Bench(cmd As String)
        Using c As New System.Net.Sockets.TcpClient("127.0.0.1", pLan_Port + 1), w As New StreamWriter(c.GetStream())
            w.WriteLine(cmd)
        End Using
    End Sub

    Private Sub Play(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible Then Continue For
            If TypeOf f Is formMain Then
                PlayMain(DirectCast(f, formMain))
            ElseIf TypeOf f Is formInput Then
                PlayInput(DirectCast(f, formInput))
            ElseIf TypeOf f Is formInfo Then
                PlayInfo(DirectCast(f, formInfo))
            Else
                PlayMessage(f)
            End If
        Next
    End Sub

    Private Sub PlayMain(f As formMain)
        Dim status As String = f.lbSTATUS.Text
        Dim info As String = f.lbINFO.Text
        If status.StartsWith("ERR:") AndAlso Once("error") Then
            Say("STATUS", status)
            Say("INFO", info)
            done.Add("finished")
        End If
        If (script = "MANUAL" OrElse script.StartsWith("CALIB")) AndAlso status = "OK" Then done.Add("finished")
        ' A close while the program still talks to a device is refused, so it is tried again.
        If done.Contains("finished") Then
            If Not closing Then
                closing = True
                Later(f, Sub()
                             f.Close()
                             closing = False
                         End Sub)
            End If
            Exit Sub
        End If
        Select Case script
            Case "SHOW"
                If f.btEXIT.Enabled AndAlso Once("show") Then
                    Dim pix As New List(Of String)
                    For p As Integer = 0 To formMain.PixelNumber - 1
                        pix.Add(CStr(f.DataGridView1(p, 0).Value))
                    Next
                    Say("PIXEL", String.Join(",", pix))
                    Say("AUTO", f.lbAUTO.Text)
                    Say("MODE", f.lbMODE.Text)
                    Say("PORT", f.lbPORT.Text)
                    Say("CALIB", f.btCALIB.Enabled.ToString)
                    done.Add("finished")
                End If
            Case "MANUAL"
                If f.btMEAS.Enabled AndAlso Once("measure") Then Later(f, AddressOf f.btMEAS.PerformClick)
                If info.StartsWith("MEASUREMENT FINISH") AndAlso Once("save") Then Later(f, AddressOf f.btSAVE.PerformClick)
            Case "CANCEL"
                If info.StartsWith("READ DATA") AndAlso Once("cancel") Then Later(f, AddressOf f.Close)
            Case "CALIB", "CALIBCANCEL"
                If f.btCALIB.Enabled AndAlso Once("calib") Then Later(f, AddressOf f.btCALIB.PerformClick)
            Case "CL1WHITE"
                ' measData_Manual's one-position white path, as btMEAS_Click calls it for white
                ' with one head, after the pattern and the head are made ready.
                If f.btEXIT.Enabled AndAlso Once("run") Then
                    Later(f, Sub()
                                 Dim ev(12) As Single, x(12) As Single, y(12) As Single
                                 Dim ok As Boolean = f.cmdUNC_TEST_PAT_SEL(formMain.eCol.nW) AndAlso f.READY_CL200(1) AndAlso f.measData_Manual(ev, x, y, True)
                                 Say("RESULT", ok.ToString & " " & pErrorCode & " " & pErrorCmmt)
                                 Say("EV", String.Join(",", ev))
                                 Say("X", String.Join(",", x))
                                 ComClose_CL200()
                                 f.Close()
                             End Sub)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The first showing gets one entry that is not a number, which must keep the dialog open;
    ''' then every showing gets readings that fall off from the centre, per colour.
    ''' </summary>
    Private Sub PlayInput(f As formInput)
        Dim colour As String = f.lbCOLOR.Text
        If Once("input " & colour) Then Say("INPUT", colour)
        If pending Then Exit Sub
        Dim xyY As New Dictionary(Of String, Single()) From {
            {"RED", {0.64, 0.33, 200}}, {"GREEN", {0.3, 0.6, 600}}, {"BLUE", {0.15, 0.06, 60}}, {"WHITE", {0.3, 0.32, 860}}}
        For t As Integer = 0 To formMain.PixelNumber - 1
            Dim u As Single = (t - 6) / 6.0F
            f.DataGridView1(t, 0).Value = CInt(xyY(colour)(2) * (1 - 0.2 * u * u) * (1 + xyY(colour)(0) * u / 10)).ToString
            f.DataGridView1(t, 1).Value = (xyY(colour)(0) + 0.002 * u).ToString
            f.DataGridView1(t, 2).Value = xyY(colour)(1).ToString
        Next
        If Once("bad entry") Then f.DataGridView1(5, 1).Value = "0.3x"
        Click(f, f.btOK)
    End Sub

    Private Sub PlayInfo(f As formInfo)
        If pending Then Exit Sub
        Say("PROMPT", f.lbINFO.Text)
        If script = "CALIBCANCEL" Then
            Click(f, f.btCANCEL)
            Exit Sub
        End If
        ' Position 3 reads 30 % high the first time: the prime reading and the three red ones.
        If f.lbINFO.Text.EndsWith("No.3") AndAlso Once("skew") Then Bench("skew 1.3 4")
        Click(f, f.btOK)
    End Sub

    ''' <summary>One click at a time on a dialog: the next waits until this one has returned.</summary>
    Private pending As Boolean
    Private Sub Click(f As Form, b As Button)
        pending = True
        Later(f, Sub()
                     b.PerformClick()
                     pending = False
                 End Sub)
    End Sub

    ''' <summary>
    ''' Message boxes: printed (Mono's message box keeps its text in the field msgbox_text), then
    ''' answered Yes where they ask, else OK.
    ''' </summary>
    Private Sub PlayMessage(f As Form)
        If Not Once("message " & f.GetHashCode.ToString) Then Exit Sub
        Dim field = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim answer As Button = Nothing
        For Each c As Control In f.Controls
            If TypeOf c Is Button AndAlso (answer Is Nothing OrElse c.Text.Contains("Yes")) Then answer = DirectCast(c, Button)
        Next
        Say("MESSAGE", If(field Is Nothing, f.Text, CStr(field.GetValue(f))))
        If answer IsNot Nothing Then Later(f, AddressOf answer.PerformClick)
    End Sub
End Module
