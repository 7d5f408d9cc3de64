<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formInput
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbCOLOR = New System.Windows.Forms.Label()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.btOK = New System.Windows.Forms.Button()
        Me.btCANCEL = New System.Windows.Forms.Button()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbCOLOR
        '
        Me.lbCOLOR.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.lbCOLOR.Location = New System.Drawing.Point(12, 9)
        Me.lbCOLOR.Name = "lbCOLOR"
        Me.lbCOLOR.Size = New System.Drawing.Size(856, 30)
        Me.lbCOLOR.TabIndex = 0
        Me.lbCOLOR.Text = "RED"
        Me.lbCOLOR.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(12, 45)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(856, 110)
        Me.DataGridView1.TabIndex = 1
        '
        'btOK
        '
        Me.btOK.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btOK.Location = New System.Drawing.Point(522, 165)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(170, 37)
        Me.btOK.TabIndex = 2
        Me.btOK.Text = "OK"
        Me.btOK.UseVisualStyleBackColor = True
        '
        'btCANCEL
        '
        Me.btCANCEL.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btCANCEL.Location = New System.Drawing.Point(698, 165)
        Me.btCANCEL.Name = "btCANCEL"
        Me.btCANCEL.Size = New System.Drawing.Size(170, 37)
        Me.btCANCEL.TabIndex = 3
        Me.btCANCEL.Text = "CANCEL"
        Me.btCANCEL.UseVisualStyleBackColor = True
        '
        'formInput
        '
        Me.AcceptButton = Me.btOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(880, 240)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbCOLOR)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.btCANCEL)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "formInput"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MANUAL INPUT"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbCOLOR As System.Windows.Forms.Label
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents btCANCEL As System.Windows.Forms.Button
End Class
