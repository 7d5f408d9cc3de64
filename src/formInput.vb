''' <summary>
''' The manual-entry dialog of /M mode. btMEAS_Click shows it once per colour, named by
''' formMain.pInfo. Columns are the 13 positions, rows are EV, x and y. OK puts the values into
''' formMain.pInputData, pInputDatax and pInputDatay; Cancel gives DialogResult.Abort.
''' </summary>
Public Class formInput

    Private Sub formInput_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim COL As DataGridViewTextBoxColumn

        With DataGridView1
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .RowHeadersWidth = 90
            .Columns.Clear()
            For I As Integer = 0 To formMain.PixelNumber - 1
                COL = New DataGridViewTextBoxColumn
                COL.Name = "Column" & I.ToString
                COL.HeaderText = I.ToString
                COL.SortMode = DataGridViewColumnSortMode.NotSortable
                COL.Width = 58
                .Columns.Add(COL)
            Next
            .Rows.Clear()
            .Rows.Add(3)
            .Rows(0).HeaderCell.Value = "EV"
            .Rows(1).HeaderCell.Value = "x"
            .Rows(2).HeaderCell.Value = "y"
        End With
    End Sub

    ' The same instance is shown once per colour, so each showing names the colour again and
    ' starts from empty entries.
    Private Sub formInput_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Not Visible Then Exit Sub
        lbCOLOR.Text = formMain.pInfo
        For Each r As DataGridViewRow In DataGridView1.Rows
            For Each c As DataGridViewCell In r.Cells
                c.Value = ""
            Next
        Next
        DialogResult = DialogResult.None
    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        DataGridView1.EndEdit()
        ' Every entry must be a number; otherwise the dialog stays open on the first bad one.
        For t As Integer = 0 To formMain.PixelNumber - 1
            For r As Integer = 0 To 2
                If Not IsNumeric(DataGridView1(t, r).Value) Then
                    MsgBox("Input Error!! " & DataGridView1.Rows(r).HeaderCell.Value & " No." & t.ToString, MsgBoxStyle.Critical)
                    DataGridView1.CurrentCell = DataGridView1(t, r)
                    Exit Sub
                End If
            Next
        Next
        For t As Integer = 0 To formMain.PixelNumber - 1
            formMain.pInputData(t) = CInt(DataGridView1(t, 0).Value)
            formMain.pInputDatax(t) = CSng(DataGridView1(t, 1).Value)
            formMain.pInputDatay(t) = CSng(DataGridView1(t, 2).Value)
        Next
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btCANCEL_Click(sender As Object, e As EventArgs) Handles btCANCEL.Click
        DialogResult = DialogResult.Abort
    End Sub

End Class
