<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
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
        Me.components = New System.ComponentModel.Container()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lbINFO = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lbAUTO = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lbMODE = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lbPORT = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btCALIB = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.btMEAS = New System.Windows.Forms.Button()
        Me.btSAVE = New System.Windows.Forms.Button()
        Me.btEXIT = New System.Windows.Forms.Button()
        Me.lbSTATUS = New System.Windows.Forms.Label()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.SerialPort2 = New System.IO.Ports.SerialPort(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lbINFO, Me.lbAUTO, Me.lbMODE, Me.lbPORT})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 276)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(880, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lbINFO
        '
        Me.lbINFO.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lbINFO.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.lbINFO.ForeColor = System.Drawing.Color.Red
        Me.lbINFO.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lbINFO.Name = "lbINFO"
        Me.lbINFO.Size = New System.Drawing.Size(627, 20)
        Me.lbINFO.Spring = True
        Me.lbINFO.Text = "ToolStripStatusLabel2"
        Me.lbINFO.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbAUTO
        '
        Me.lbAUTO.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lbAUTO.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.lbAUTO.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lbAUTO.Name = "lbAUTO"
        Me.lbAUTO.Size = New System.Drawing.Size(56, 20)
        Me.lbAUTO.Text = "MANUAL"
        '
        'lbMODE
        '
        Me.lbMODE.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lbMODE.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.lbMODE.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lbMODE.Name = "lbMODE"
        Me.lbMODE.Size = New System.Drawing.Size(50, 20)
        Me.lbMODE.Text = "4K GBR"
        '
        'lbPORT
        '
        Me.lbPORT.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lbPORT.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.lbPORT.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lbPORT.Name = "lbPORT"
        Me.lbPORT.Size = New System.Drawing.Size(132, 20)
        Me.lbPORT.Text = "192.168.10.10 CL:COM11"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 5
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btCALIB, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.DataGridView1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btMEAS, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btSAVE, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btEXIT, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lbSTATUS, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 84.6395!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 15.3605!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(880, 276)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'btCALIB
        '
        Me.btCALIB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btCALIB.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btCALIB.Location = New System.Drawing.Point(179, 236)
        Me.btCALIB.Name = "btCALIB"
        Me.btCALIB.Size = New System.Drawing.Size(170, 37)
        Me.btCALIB.TabIndex = 1
        Me.btCALIB.Text = "CALIBRATION"
        Me.btCALIB.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TableLayoutPanel1.SetColumnSpan(Me.DataGridView1, 5)
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(3, 3)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowTemplate.Height = 21
        Me.DataGridView1.Size = New System.Drawing.Size(874, 227)
        Me.DataGridView1.TabIndex = 0
        Me.DataGridView1.TabStop = False
        '
        'btMEAS
        '
        Me.btMEAS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btMEAS.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btMEAS.Location = New System.Drawing.Point(355, 236)
        Me.btMEAS.Name = "btMEAS"
        Me.btMEAS.Size = New System.Drawing.Size(170, 37)
        Me.btMEAS.TabIndex = 0
        Me.btMEAS.Text = "MEASURE"
        Me.btMEAS.UseVisualStyleBackColor = True
        '
        'btSAVE
        '
        Me.btSAVE.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btSAVE.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btSAVE.Location = New System.Drawing.Point(531, 236)
        Me.btSAVE.Name = "btSAVE"
        Me.btSAVE.Size = New System.Drawing.Size(170, 37)
        Me.btSAVE.TabIndex = 0
        Me.btSAVE.Text = "SAVE"
        Me.btSAVE.UseVisualStyleBackColor = True
        '
        'btEXIT
        '
        Me.btEXIT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btEXIT.Font = New System.Drawing.Font("MS UI Gothic", 18.0!)
        Me.btEXIT.Location = New System.Drawing.Point(707, 236)
        Me.btEXIT.Name = "btEXIT"
        Me.btEXIT.Size = New System.Drawing.Size(170, 37)
        Me.btEXIT.TabIndex = 0
        Me.btEXIT.Text = "EXIT"
        Me.btEXIT.UseVisualStyleBackColor = True
        '
        'lbSTATUS
        '
        Me.lbSTATUS.AutoSize = True
        Me.lbSTATUS.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbSTATUS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbSTATUS.Font = New System.Drawing.Font("MS UI Gothic", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbSTATUS.ForeColor = System.Drawing.Color.Red
        Me.lbSTATUS.Location = New System.Drawing.Point(3, 236)
        Me.lbSTATUS.Margin = New System.Windows.Forms.Padding(3)
        Me.lbSTATUS.Name = "lbSTATUS"
        Me.lbSTATUS.Size = New System.Drawing.Size(170, 37)
        Me.lbSTATUS.TabIndex = 0
        Me.lbSTATUS.Text = "ERR:999"
        Me.lbSTATUS.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'formMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(880, 298)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "formMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents btEXIT As System.Windows.Forms.Button
    Friend WithEvents btSAVE As System.Windows.Forms.Button
    Friend WithEvents btMEAS As System.Windows.Forms.Button
    Friend WithEvents lbINFO As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbAUTO As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbMODE As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbPORT As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbSTATUS As System.Windows.Forms.Label
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents btCALIB As System.Windows.Forms.Button
    Friend WithEvents SerialPort2 As System.IO.Ports.SerialPort
End Class
