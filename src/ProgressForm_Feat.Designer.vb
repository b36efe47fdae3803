<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ProgressForm_Feat
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label6 = New PriviMex.LabelEx()
        Me.lblAllCount = New PriviMex.LabelEx()
        Me.lblCount = New PriviMex.LabelEx()
        Me.Label3 = New PriviMex.LabelEx()
        Me.Label1 = New PriviMex.LabelEx()
        Me.bwRenameFeat = New System.ComponentModel.BackgroundWorker()
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!)
        Me.Label6.Location = New System.Drawing.Point(200, 43)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(13, 17)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "/"
        '
        'lblAllCount
        '
        Me.lblAllCount.AutoSize = True
        Me.lblAllCount.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!)
        Me.lblAllCount.Location = New System.Drawing.Point(221, 43)
        Me.lblAllCount.Name = "lblAllCount"
        Me.lblAllCount.Size = New System.Drawing.Size(22, 17)
        Me.lblAllCount.TabIndex = 37
        Me.lblAllCount.Text = "10"
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!)
        Me.lblCount.Location = New System.Drawing.Point(163, 43)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(22, 17)
        Me.lblCount.TabIndex = 36
        Me.lblCount.Text = "10"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!)
        Me.Label3.Location = New System.Drawing.Point(12, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 17)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "進捗：フィーチャー数"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Yu Gothic UI", 9.75!)
        Me.Label1.Location = New System.Drawing.Point(12, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(122, 17)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "フィーチャー名を変更中"
        '
        'ProgressForm_Feat
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(341, 84)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblAllCount)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProgressForm_Feat"
        Me.Text = "フィーチャー名/寸法名一括変更"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblAllCount As System.Windows.Forms.Label
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bwRenameFeat As System.ComponentModel.BackgroundWorker
End Class
