<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formInfo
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
        Me.lbINFO = New System.Windows.Forms.Label()
        Me.btOK = New System.Windows.Forms.Button()
        Me.btCANCEL = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbINFO
        '
        Me.lbINFO.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.lbINFO.Location = New System.Drawing.Point(12, 9)
        Me.lbINFO.Name = "lbINFO"
        Me.lbINFO.Size = New System.Drawing.Size(456, 90)
        Me.lbINFO.TabIndex = 0
        Me.lbINFO.Text = "CL-200A"
        Me.lbINFO.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btOK
        '
        Me.btOK.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btOK.Location = New System.Drawing.Point(122, 109)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(170, 37)
        Me.btOK.TabIndex = 1
        Me.btOK.Text = "OK"
        Me.btOK.UseVisualStyleBackColor = True
        '
        'btCANCEL
        '
        Me.btCANCEL.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btCANCEL.Location = New System.Drawing.Point(298, 109)
        Me.btCANCEL.Name = "btCANCEL"
        Me.btCANCEL.Size = New System.Drawing.Size(170, 37)
        Me.btCANCEL.TabIndex = 2
        Me.btCANCEL.Text = "CANCEL"
        Me.btCANCEL.UseVisualStyleBackColor = True
        '
        'formInfo
        '
        Me.AcceptButton = Me.btOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 180)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbINFO)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.btCANCEL)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "formInfo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CALIBRATION"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbINFO As System.Windows.Forms.Label
    Friend WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents btCANCEL As System.Windows.Forms.Button
End Class
