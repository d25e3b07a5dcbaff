<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdater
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdater))
        Me.pgFile = New System.Windows.Forms.ProgressBar()
        Me.txtFunction = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pgByte = New System.Windows.Forms.ProgressBar()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.btnDetail = New System.Windows.Forms.Button()
        Me.lblDetail = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.pgProcess = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'pgFile
        '
        Me.pgFile.Location = New System.Drawing.Point(12, 30)
        Me.pgFile.Name = "pgFile"
        Me.pgFile.Size = New System.Drawing.Size(440, 10)
        Me.pgFile.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pgFile.TabIndex = 0
        '
        'txtFunction
        '
        Me.txtFunction.BackColor = System.Drawing.SystemColors.Control
        Me.txtFunction.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFunction.Location = New System.Drawing.Point(13, 12)
        Me.txtFunction.Name = "txtFunction"
        Me.txtFunction.Size = New System.Drawing.Size(439, 12)
        Me.txtFunction.TabIndex = 1
        Me.txtFunction.TabStop = False
        Me.txtFunction.Text = "ファイルダウンロード中..."
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(345, 320)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(107, 32)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "中止"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pgByte
        '
        Me.pgByte.Location = New System.Drawing.Point(12, 46)
        Me.pgByte.Name = "pgByte"
        Me.pgByte.Size = New System.Drawing.Size(440, 10)
        Me.pgByte.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pgByte.TabIndex = 0
        '
        'txtFilename
        '
        Me.txtFilename.BackColor = System.Drawing.SystemColors.Control
        Me.txtFilename.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFilename.Location = New System.Drawing.Point(13, 62)
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.Size = New System.Drawing.Size(438, 12)
        Me.txtFilename.TabIndex = 3
        Me.txtFilename.TabStop = False
        Me.txtFilename.Text = "MainProgram.exe"
        '
        'btnDetail
        '
        Me.btnDetail.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnDetail.Location = New System.Drawing.Point(12, 85)
        Me.btnDetail.Name = "btnDetail"
        Me.btnDetail.Size = New System.Drawing.Size(18, 18)
        Me.btnDetail.TabIndex = 4
        Me.btnDetail.Text = "▼"
        Me.btnDetail.UseVisualStyleBackColor = True
        '
        'lblDetail
        '
        Me.lblDetail.AutoSize = True
        Me.lblDetail.Location = New System.Drawing.Point(36, 88)
        Me.lblDetail.Name = "lblDetail"
        Me.lblDetail.Size = New System.Drawing.Size(29, 12)
        Me.lblDetail.TabIndex = 5
        Me.lblDetail.Text = "詳細"
        '
        'txtLog
        '
        Me.txtLog.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtLog.Location = New System.Drawing.Point(12, 109)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(440, 205)
        Me.txtLog.TabIndex = 6
        '
        'pgProcess
        '
        Me.pgProcess.Location = New System.Drawing.Point(239, 8)
        Me.pgProcess.Name = "pgProcess"
        Me.pgProcess.Size = New System.Drawing.Size(213, 16)
        Me.pgProcess.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pgProcess.TabIndex = 7
        Me.pgProcess.Value = 50
        '
        'frmUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 361)
        Me.ControlBox = False
        Me.Controls.Add(Me.pgProcess)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.lblDetail)
        Me.Controls.Add(Me.btnDetail)
        Me.Controls.Add(Me.txtFilename)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.pgByte)
        Me.Controls.Add(Me.txtFunction)
        Me.Controls.Add(Me.pgFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdater"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "更新中"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pgFile As System.Windows.Forms.ProgressBar
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pgByte As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDetail As System.Windows.Forms.Button
    Friend WithEvents lblDetail As System.Windows.Forms.Label
    Friend WithEvents pgProcess As System.Windows.Forms.ProgressBar
    Public WithEvents txtLog As System.Windows.Forms.TextBox
    Public WithEvents txtFunction As System.Windows.Forms.TextBox
    Public WithEvents txtFilename As System.Windows.Forms.TextBox
End Class
