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

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdater))
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.pgProcess = New System.Windows.Forms.ProgressBar()
        Me.pgFile = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtFunction = New System.Windows.Forms.TextBox()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.lblFunction = New System.Windows.Forms.Label()
        Me.pgByte = New System.Windows.Forms.ProgressBar()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(20, 30)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(417, 319)
        Me.txtLog.TabIndex = 1
        '
        'pgProcess
        '
        Me.pgProcess.Location = New System.Drawing.Point(20, 78)
        Me.pgProcess.Maximum = 13
        Me.pgProcess.Name = "pgProcess"
        Me.pgProcess.Size = New System.Drawing.Size(417, 10)
        Me.pgProcess.TabIndex = 11
        '
        'pgFile
        '
        Me.pgFile.Location = New System.Drawing.Point(20, 112)
        Me.pgFile.Maximum = 1000000
        Me.pgFile.Name = "pgFile"
        Me.pgFile.Size = New System.Drawing.Size(417, 10)
        Me.pgFile.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(20, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 12)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "処理全体:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(20, 97)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 12)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "ファイル毎:"
        '
        'txtFunction
        '
        Me.txtFunction.Location = New System.Drawing.Point(127, 7)
        Me.txtFunction.Name = "txtFunction"
        Me.txtFunction.ReadOnly = True
        Me.txtFunction.Size = New System.Drawing.Size(309, 19)
        Me.txtFunction.TabIndex = 15
        Me.txtFunction.Text = "初期化中..."
        '
        'txtFilename
        '
        Me.txtFilename.Location = New System.Drawing.Point(20, 376)
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.ReadOnly = True
        Me.txtFilename.Size = New System.Drawing.Size(417, 19)
        Me.txtFilename.TabIndex = 16
        '
        'lblFunction
        '
        Me.lblFunction.AutoSize = True
        Me.lblFunction.BackColor = System.Drawing.Color.Transparent
        Me.lblFunction.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblFunction.Location = New System.Drawing.Point(18, 11)
        Me.lblFunction.Name = "lblFunction"
        Me.lblFunction.Size = New System.Drawing.Size(103, 12)
        Me.lblFunction.TabIndex = 17
        Me.lblFunction.Text = "現在の処理内容:"
        '
        'pgByte
        '
        Me.pgByte.Location = New System.Drawing.Point(20, 143)
        Me.pgByte.Maximum = 1000000
        Me.pgByte.Name = "pgByte"
        Me.pgByte.Size = New System.Drawing.Size(417, 10)
        Me.pgByte.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(20, 403)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(164, 23)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "キャンセル"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 434)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.pgByte)
        Me.Controls.Add(Me.lblFunction)
        Me.Controls.Add(Me.txtFilename)
        Me.Controls.Add(Me.txtFunction)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pgFile)
        Me.Controls.Add(Me.pgProcess)
        Me.Controls.Add(Me.txtLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdater"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "アップデート"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents txtFunction As System.Windows.Forms.TextBox
    Public WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblFunction As System.Windows.Forms.Label
End Class
